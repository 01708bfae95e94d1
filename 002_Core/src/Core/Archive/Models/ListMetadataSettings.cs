/*
 * Metadata for one list, serialized as XML under the fixed name List.xml.metadata. SaveAsync takes
 * a folder and appends that name, while LoadProjectAsync takes a full file path, so a caller
 * loading a saved file must combine the folder with LIST_XML_FILE_NAME itself.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Core.Utilities;

namespace Core.Archive.Models
{
	[Serializable]
	[XmlType("ListMetadataSettings", Namespace = "http://schemas.vyapin.com/archiver/listmetadatasettings/")]
	public class ListMetadataSettings
	{
		/// <summary>
		/// Shared by SaveAsync; a load of the same file has to use this name.
		/// </summary>
		public const string LIST_XML_FILE_NAME = "List.xml.metadata";

		[XmlElement]
		public string Title { get; set; }

		[XmlElement]
		public string ID { get; set; }

		[XmlElement]
		public int BaseTemplate { get; set; }

		[XmlElement]
		public string ServerRelativeUrl { get; set; }

		[XmlElement]
		public string ServerProtocolName { get; set; }

		[XmlElement]
		public int LocaleID { get; set; }

		public Task SaveAsync(string folderPath)
		{
			string listXmlPath = Path.Combine(folderPath, LIST_XML_FILE_NAME);
			// The serializer's task is returned without awaiting.
			return XmlSerializationManager<ListMetadataSettings>.SerializeAsync(this, listXmlPath);
		}

		public static Task<ListMetadataSettings> LoadProjectAsync(string settingsFilePath)
		{
			return XmlSerializationManager<ListMetadataSettings>.DeserializeAsync(settingsFilePath);
		}
	}
}
