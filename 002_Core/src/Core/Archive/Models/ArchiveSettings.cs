using Core.Native;
using Core.Settings;
using Core.Utilities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Archive.Models
{
    /// <summary>
    /// Hold data for saving the this project.
    /// </summary>
    [Serializable]
    [XmlType("ArchiveSettings", Namespace = @"http://schemas.archiver.example/archiver/archivesettings/")]
    public class ArchiveSettings
    {
        /// <summary>
        /// The project file name.
        /// </summary>
        public const string PROJECT_FILE_NAME = "Detail.xml";

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        [XmlElement]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        [XmlElement]
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the created date.
        /// </summary>
        [XmlElement]
        public DateTime Created { get; set; } = DateTime.UtcNow;

        /// <summary>
        /// Gets or sets the last modified date.
        /// </summary>
        [XmlElement]
        public DateTime Modified { get; set; } = DateTime.UtcNow;

        /// <summary>
        /// Gets or sets a value indicating whether to use native file system api.
        /// </summary>
        [XmlElement]
        public bool? UseNativeFileSystemApi { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to create DateTime Stamp.
        /// </summary>
        [XmlElement]
        public bool CreateDateTimeStampFolder { get; set; }

        /// <summary>
        /// Gets or sets the tags.
        /// </summary>
        [XmlArray("Tags")]
        [XmlArrayItem("Tag")]
        public List<string> Tags { get; set; } = new List<string>();

        /// <summary>
        /// Gets or sets the content sources.
        /// </summary>
        [XmlArray("ContentSources")]
        [XmlArrayItem("ContentSource")]
        public List<ArchiveSource> ContentSources { get; set; } = new List<ArchiveSource>();        

        /// <summary>
        /// The threshold.
        /// </summary>
        [XmlElement("Threshold")]
        public ThresholdSettings Threshold = new ThresholdSettings();       

        /// <summary>
        /// Saves as an asynchronous operation.
        /// </summary>
        /// <returns>Task status.</returns>
        public Task SaveAsync()
        {
            // The settings folder is built as <CommonArchiveRepositoryFolderPath>\<Name>\Settings.
            // It is combined before Name is checked, but the path is only used once the check
            // passes.
            string projectSettingsFolder = Path.Combine(
                Path.Combine(Product.CommonArchiveRepositoryFolderPath, Name), "Settings");

            string projectFilePath = $@"{projectSettingsFolder}\{PROJECT_FILE_NAME}";           

            // Name is checked before any folder or file is created, since it becomes part of the
            // path.
            if (!string.IsNullOrWhiteSpace(Name) && Core.Native.FileSystemHelper.IsValidName(Name) == true)
            {
                if (!Directory.Exists(projectSettingsFolder))
                {
                    // Created is reset only when the settings folder is new, so saving an existing
                    // project keeps its original creation date.
                    Created = DateTime.UtcNow;
                    Directory.CreateDirectory(projectSettingsFolder);
                }
                return XmlSerializationManager<ArchiveSettings>.SerializeAsync(this, projectFilePath);
            }
            else
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteLine(Guid.Empty, "ProjectSettings", "SaveAsync", new[] { "Name is invalid", string.Format(FileSystemHelper.InvalidCharacterMessage, Name) });
                // The error is logged and then rethrown, so callers must handle the exception; no
                // file is written.
                throw new ApplicationException(string.Format(FileSystemHelper.InvalidCharacterMessage, Name));
            }
        }

        /// <summary>
        /// Saves as an asynchronous operation.
        /// </summary>
        /// <param name="path">The path to save.</param>
        /// <returns>Task status.</returns>
        public Task SaveAsync(string path)
        {
            // This overload skips the name check and creates no folders, so the target folder must
            // already exist.
            string projectFilePath = Path.Combine(path, PROJECT_FILE_NAME);
            return XmlSerializationManager<ArchiveSettings>.SerializeAsync(this, projectFilePath);
        }

        /// <summary>
        /// Loads the project asynchronously.
        /// </summary>
        /// <param name="archiveSettingsFolderPath">The archive settings folder path.</param>
        /// <returns>Archive settings instance.</returns>
        public static Task<ArchiveSettings> LoadProjectAsync(string archiveSettingsFolderPath)
        {
            return XmlSerializationManager<ArchiveSettings>.DeserializeAsync(Path.Combine(archiveSettingsFolderPath, PROJECT_FILE_NAME));
        }

        /// <summary>
        /// Loads the project asynchronously.
        /// </summary>        
        /// <returns>Archive settings instance.</returns>
        public static Task<ArchiveSettings> LoadProjectAsync()
        {
            // This reads from ArchiveSettingsFolder, which is the same location ProjectFile
            // reports, and not the per-name folder that SaveAsync() writes to.
            return XmlSerializationManager<ArchiveSettings>.DeserializeAsync(Path.Combine(Product.ArchiveSettingsFolder, PROJECT_FILE_NAME));
        }
                
        /// <summary>
        /// Gets or sets the path of the project.
        /// </summary>
        [XmlIgnore]
        public string ProjectFile
        {
            get { return Path.Combine(Product.ArchiveSettingsFolder, PROJECT_FILE_NAME); }
        }
    }
}
