/*
 * Holds a summary of one list's settings and counts as a plain record that can be serialized to
 * XML. It is written as a "List" element in its own namespace, with every property stored as an
 * attribute. SaveAsync and LoadAsync hand the work to XmlSerializationManager: SaveAsync saves
 * into a folder, and LoadAsync loads from a setting file path.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Pelvera.SharePoint.Core;
using System.IO;
using Core.Utilities;

namespace Core.Schema
{
    [Serializable]
    [XmlType("List",Namespace = "http://schemas.archiverjob.example/archiver/listinformation/")]
    public class ListInformation
    {
        [XmlAttribute]
        public bool DoesHaveUniquePermissionsAsync
        { get; set; }

        [XmlAttribute]
        public global::System.Boolean EnableVersioning
        { get; set; }

        [XmlAttribute]
        public global::Pelvera.SharePoint.Core.SPBaseType BaseType
        { get; set; }

        [XmlAttribute]
        public global::System.Boolean EnableMinorVersions
        { get; set; }

        [XmlAttribute]
        public global::System.String ParentWebUrl
        { get; set; }

        [XmlAttribute]
        public global::System.Int32 ItemCount
        { get; set; }

        /// <summary>
        /// Kept as text, so the value is written and read back as whatever string was assigned,
        /// with no date parsing.
        /// </summary>
        [XmlAttribute]
        public global::System.String LastItemModifiedDate
        { get; set; }

        [XmlAttribute]
        public global::System.String Title
        { get; set; }

        [XmlAttribute]
        public global::System.Boolean Hidden
        { get; set; }

        [XmlAttribute]
        public global::System.Boolean EnableModeration
        { get; set; }

        [XmlAttribute]
        public global::System.String EntityTypeName
        { get; set; }

        [XmlAttribute]
        public Guid Id
        { get; set; }

        [XmlAttribute]
        public global::System.String ServerrelativeUrl
        { get; set; }

        /// <summary>
        /// The folder path is passed to the serializer as given; XmlSerializationManager decides
        /// the file name inside it.
        /// </summary>
        public Task SaveAsync(string folderPath)
        {
            return XmlSerializationManager<ListInformation>.SerializeAsync(this, folderPath);
        }

        /// <summary>
        /// A missing file is not an error. The caller gets a completed task holding a new instance
        /// whose Id is Guid.Empty, with zero counts, false flags and null strings.
        /// </summary>
        public static Task<ListInformation> LoadAsync(string settingFile)
        {
            if (File.Exists(settingFile))
                return XmlSerializationManager<ListInformation>.DeserializeAsync(settingFile);

            return Task.FromResult(new ListInformation());
        }
    }
}
