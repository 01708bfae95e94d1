/*
 * Records the product and operating-system versions along with a numeric SnapVersion, persisted as
 * one XML file in the archive timestamp settings folder rather than the general settings folder.
 * Save and SaveAsync create that folder before serializing. Load and LoadAsync return a default
 * instance when the file is missing or an exception escapes.
 */
using Core.Utilities;
using Diagnostics2;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Settings
{
    [Serializable]
    [XmlType("VersionSettings", Namespace = "http://schemas.softwarevendor.example/dockit365/versionsettings/")]
    public class VersionSettings
    {

        /// <summary>
        /// The initializer runs in the implicit constructor that XmlSerializer calls before
        /// reading, so a file without this element loads as 100.
        /// </summary>
        [XmlElement]
        public ulong SnapVersion { get; set; } = 100;

        /// <summary>
        /// Current Archive Version
        /// </summary>
        [XmlElement]
        public string ProductVersion { get; set; }

        /// <summary>
        /// Operating System Version
        /// </summary>
        [XmlElement]
        public string OSVersion { get; set; }

        private static string VersionSettingsFilePath
        {
            get
            {
                return Path.Combine(Product.ArchiveTimestampSettingsFolder, "VersionSettings.xml");
            }
        }

        /// <summary>
        /// Serialize rethrows after logging, so a failed write propagates to the caller; SaveAsync
        /// reports it through its task instead.
        /// </summary>
        public void Save()
        {
            if (!Directory.Exists(Product.ArchiveTimestampSettingsFolder))
            {
                Directory.CreateDirectory(Product.ArchiveTimestampSettingsFolder);
            }

            XmlSerializationManager<VersionSettings>.Serialize(this, VersionSettingsFilePath);

        }

        public Task SaveAsync()
        {
            if (!Directory.Exists(Product.ArchiveTimestampSettingsFolder))
                Directory.CreateDirectory(Product.ArchiveTimestampSettingsFolder);

            return XmlSerializationManager<VersionSettings>.SerializeAsync(this, VersionSettingsFilePath);
        }

        /// <summary>
        /// If the file exists but Deserialize cannot read it, Deserialize logs the error and
        /// returns null, and that null is handed back to the caller unchanged.
        /// </summary>
        public static VersionSettings Load()
        {
            try
            {
                if (File.Exists(VersionSettingsFilePath))
                {
                    return XmlSerializationManager<VersionSettings>.Deserialize(VersionSettingsFilePath);
                }
                else
                {
                    return new VersionSettings();
                }
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "GeneralSettings", "Load", e.Message);
            }

            return new VersionSettings();
        }

        public static async Task<VersionSettings> LoadAsync()
        {
            try
            {
                if (File.Exists(VersionSettingsFilePath))
                {
                    return await XmlSerializationManager<VersionSettings>.DeserializeAsync(VersionSettingsFilePath);
                }
                else
                {
                    return new VersionSettings();
                }
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "GeneralSettings", "LoadAsync", e.Message);
            }

            return new VersionSettings();
        }

        /// <summary>
        /// True only when the file is present; Load's default instance alone does not tell whether
        /// a file was found.
        /// </summary>
        public static bool DoesVersionSettingsFileExist()
        {
            return File.Exists(VersionSettingsFilePath);
        }
    }
}
