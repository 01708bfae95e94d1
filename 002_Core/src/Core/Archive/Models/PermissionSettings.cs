/*
 * XML model of role assignments: a Roles list of Role elements, each flattening one principal's
 * permission data into attributes, including its ID, type, title, name, description, order, mask,
 * hidden flag and permission kinds.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Microsoft.SharePoint.Client.Utilities;
using Microsoft.SharePoint.Client;

namespace Core.Archive.Models
{
	[Serializable]
	[XmlType("PermissionSettings", Namespace = "http://schemas.vyapin.com/archiver/permissionSettings/")]

	public class PermissionSettings
	{
		[XmlArray("Roles")]
		[XmlArrayItem("Role")]
		public List<SourcePermission> Roles { get; set; } = new List<SourcePermission>();
	}
	public class SourcePermission
	{
		[XmlAttribute]
		public string Id { get; set; }

		[XmlAttribute]
		public int PrincipalID { get; set; }

		[XmlAttribute]
		public string Title { get; set; }

		[XmlAttribute]
		public string Name { get; set; }

		[XmlAttribute]
		public string Description { get; set; }

		[XmlAttribute]
		public string Order { get; set; }

		[XmlAttribute]
		public string Type { get; set; }

		[XmlAttribute]
		public PrincipalType PrincipalType { get; set; }

		[XmlAttribute]
		public long PermissionMask { get; set; }

		[XmlAttribute]
		public bool Hidden { get; set; }

		[XmlAttribute]
		public List<PermissionKind> PermissionKinds { get; set; }
	}
}
