/*
 * XML shapes for a per-file change history: a ChangeHistory root holding a Properties list of
 * Property entries, each storing version, name, value and modified time as string attributes.
 * CreateInstance either starts an empty history or loads an existing one from disk, and Save or
 * SaveAsync write it back through the shared XML serializer.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Core.Utilities;

namespace Core.Archive.Models
{
    [Serializable]
    [XmlType("Property")]
    public class FileMetadata
    {
        [XmlAttribute]
        public string Version;

        [XmlAttribute]
        public string Name;

        [XmlAttribute]
        public string Value;

        [XmlAttribute]
        public string Modified;
    }

    [Serializable]
    [XmlType("ChangeHistory")]
    public class FileMetadataCollection
    {
        [XmlArray("Properties")]
        [XmlArrayItem("Property")]
        public List<FileMetadata> MetadataCollection = new List<FileMetadata>();

        /// <summary>
        /// When IsFirst is true the path is ignored and a new empty collection is returned;
        /// otherwise the file at path is deserialized.
        /// </summary>
        public static FileMetadataCollection CreateInstance(bool IsFirst, string path)
        {
            if (!IsFirst)
            {
                return XmlSerializationManager<FileMetadataCollection>.Deserialize(path);
            }
            else
            {
                return new FileMetadataCollection();
            }
        }

        public async Task<bool> SaveAsync(string path)
        {
            await XmlSerializationManager<FileMetadataCollection>.SerializeAsync(this, path);
            // Returns true once the serializer's task has completed.
            return true;
        }

        public void Save(string path)
        {
            XmlSerializationManager<FileMetadataCollection>.Serialize(this, path);
        }
    }
}
