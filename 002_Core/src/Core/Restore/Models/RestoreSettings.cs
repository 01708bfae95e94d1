/*
 * Holds the items to restore and the domain mappings, and reads and writes them as XML through
 * XmlSerializationManager. The parameterless save writes Detail.xml into a Restore\Settings folder
 * under the common user data path and creates that folder first. LoadProjectAsync reads Detail.xml
 * from whichever folder it is given, so passing that same folder loads what was saved.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Restore.Models
{
    using Core.Restore.Models;
    using Core.Utilities;
    using Pelvera.SharePoint.Core;

    [Serializable]
    [XmlType("RestoreSettings", Namespace = "http://schemas.archiver.example/archiver/restoresettings/")]
    public class RestoreSettings
    {
        public const string FILE_NAME = "Detail.xml";

        public Task SaveAsync()
        {
            var restoreSettingsFolderPath = Path.Combine(Product.CommonUserDataFolderPath, "Restore", "Settings");
            var restoreFilePath = Path.Combine(restoreSettingsFolderPath, FILE_NAME);

            if (!Directory.Exists(restoreSettingsFolderPath))
                Directory.CreateDirectory(restoreSettingsFolderPath);

            return XmlSerializationManager<RestoreSettings>.SerializeAsync(this, restoreFilePath);
        }

        /// <summary>
        /// Writes to exactly the path given and creates no folder.
        /// </summary>
        public Task SaveAsync(string path)
        {
            return XmlSerializationManager<RestoreSettings>.SerializeAsync(this, path);
        }

        /// <summary>
        /// Serialized as one RestoreItems wrapper element holding a RestoreItem element per entry.
        /// </summary>
        [XmlArray("RestoreItems"), XmlArrayItem("RestoreItem")]
        public List<RestoreItem> RestoreItems
        {
            get;
            set;
        } = new List<RestoreItem>();

        /// <summary>
        /// Serialized without a wrapper, so each mapping becomes its own DomainMapping element
        /// directly under the root.
        /// </summary>
        [XmlElement]
        public List<DomainMapping> DomainMapping
        {
            get;
            set;
        } = new List<DomainMapping>();

        public static Task<RestoreSettings> LoadProjectAsync(string restoreSettingsFolderPath)
        {
            return XmlSerializationManager<RestoreSettings>.DeserializeAsync(Path.Combine(restoreSettingsFolderPath, FILE_NAME));
        }
    }
}
