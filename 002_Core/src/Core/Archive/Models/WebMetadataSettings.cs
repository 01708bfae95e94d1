/*
 * Metadata for one site, including the archive engine version and server details, serialized as
 * XML under the fixed name Web.xml.metadata. SaveAsync takes a folder and appends that name, while
 * LoadProjectAsync takes a full file path, so a caller loading it must join the folder with
 * WEB_XML_FILE_NAME.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Core.Utilities;

namespace Core.Archive.Models
{
	[Serializable]
	[XmlType("WebMetadataSettings", Namespace = "http://schemas.vyapin.com/archiver/webmetadatasettings/")]
	public class WebMetadataSettings
	{
		public const string WEB_XML_FILE_NAME = "Web.xml.metadata";

		[XmlElement]
		public string ArchiveEngineVersion { get; set; }

		[XmlElement]
		public string Title { get; set; }

		[XmlElement]
		public string ID { get; set; }

		[XmlElement]
		public string Url { get; set; }

		[XmlElement]
		public string ServerRelativeUrl { get; set; }

		[XmlElement]
		public string ServerVersion { get; set; }

		[XmlElement]
		public string ServerProtocolName { get; set; }

		public Task SaveAsync(string folderPath)
		{
			// Any file already at this path is handled by the serializer; no existence check is
			// made here.
			string webXmlPath = Path.Combine(folderPath, WEB_XML_FILE_NAME);
			return XmlSerializationManager<WebMetadataSettings>.SerializeAsync(this, webXmlPath);
		}

		public static Task<WebMetadataSettings> LoadProjectAsync(string settingsFilePath)
		{
			return XmlSerializationManager<WebMetadataSettings>.DeserializeAsync(settingsFilePath);
		}
	}
}
