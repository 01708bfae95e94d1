/*
 * Holds the application-wide settings and keeps them in one XML file in the product's settings
 * folder. The constructor sets every default, and XmlSerializer runs it before reading the file,
 * so an element missing from the file keeps its default. Save and SaveAsync make sure the folder
 * exists and pass the object to XmlSerializationManager. Load and LoadAsync read it back, and fall
 * back to a fresh default instance when the file is absent or an exception escapes.
 */
using Core.Utilities;
using Diagnostics2;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Settings
{
    [Serializable]
    [XmlType("GeneralSettings", Namespace = "http://schemas.softwarevendor.example/dockit365/generalsettings/")]
    public class GeneralSettings
    {

        /// <summary>
        /// These are the values used when no file exists and for any element a saved file lacks;
        /// DateFormat is left at its enum's default value.
        /// </summary>
        public GeneralSettings()
        {
            VerboseLoggingEnabled = false;
            ListenerHubPortNumber = 5050;
            UseNativeFileSystemApi = true;

            // The Distinct in Load compares these strings case-sensitively, so a saved '.XML' next
            // to the default '.xml' is kept as a separate entry.
            ServerRenderingFileExtensions = new List<string>();
            ServerRenderingFileExtensions.Add(".aspx");
            ServerRenderingFileExtensions.Add(".xsn");
            ServerRenderingFileExtensions.Add(".master");
            ServerRenderingFileExtensions.Add(".mhtml");
            ServerRenderingFileExtensions.Add(".mht");
            ServerRenderingFileExtensions.Add(".xml");
            ServerRenderingFileExtensions.Add(".xoml");
            ServerRenderingFileExtensions.Add(".html");
            ServerRenderingFileExtensions.Add(".xoml.rules");
            CommonArchiveFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver", "Archives");
        }


        [XmlElement]
        public bool VerboseLoggingEnabled { get; set; }

        [XmlElement]
        public string CommonArchiveFolderPath
        {
            get;
            set;
        }

        [XmlElement]
        public DateFormatType DateFormat { get; set; }

        [XmlElement]
        public int ListenerHubPortNumber { get; set; }

        [XmlElement]
        public bool UseNativeFileSystemApi { get; set; }

        [XmlArray("ServerRenderingFileExtensions")]
        [XmlArrayItem("FileExtension")]
        public List<string> ServerRenderingFileExtensions { get; set; }

        /// <summary>
        /// Built on each access from Product.SettingsFolder, so Save, Load and the existence check
        /// all address the same file.
        /// </summary>
        private static string GeneralSettingsFilePath
        {
            get { return Path.Combine(Product.SettingsFolder, "GeneralSettings.xml"); }
        }

        /// <summary>
        /// XmlSerializationManager.Serialize logs and rethrows, so a failed write reaches the
        /// caller of Save.
        /// </summary>
        public void Save()
        {
            if (!Directory.Exists(Product.SettingsFolder))
                Directory.CreateDirectory(Product.SettingsFolder);

            XmlSerializationManager<GeneralSettings>.Serialize(this, GeneralSettingsFilePath);
        }

        /// <summary>
        /// The folder is created synchronously on the calling thread; only serialization runs on
        /// the thread pool, and its exception surfaces when the returned task is awaited.
        /// </summary>
        public Task SaveAsync()
        {
            if (!Directory.Exists(Product.SettingsFolder))
                Directory.CreateDirectory(Product.SettingsFolder);

            return XmlSerializationManager<GeneralSettings>.SerializeAsync(this, GeneralSettingsFilePath);
        }

        /// <summary>
        /// There are three outcomes. No file gives defaults. A file that Deserialize can't read
        /// gives null, because Deserialize logs the error and returns default(T) itself. Any other
        /// exception is logged here, and defaults are returned.
        /// </summary>
        public static GeneralSettings Load()
        {
            try
            {
                if (File.Exists(GeneralSettingsFilePath))
                {
                    var settings = XmlSerializationManager<GeneralSettings>.Deserialize(GeneralSettingsFilePath);
                    // The serializer adds the saved extensions to the defaults that the
                    // constructor filled in, so each extension is kept once.
                    if (settings != null)
                        settings.ServerRenderingFileExtensions = settings.ServerRenderingFileExtensions.Distinct().ToList();
                    return settings;
                }
                else
                {
                    return new GeneralSettings();
                }
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "GeneralSettings", "Load", e.Message);
            }

            return new GeneralSettings();
        }
        /// <summary>
        /// This has the same outcomes as Load; an exception from the awaited task is caught by the
        /// same handler.
        /// </summary>
        public static async Task<GeneralSettings> LoadAsync()
        {
            try
            {
                if (File.Exists(GeneralSettingsFilePath))
                {
                    var settings = await XmlSerializationManager<GeneralSettings>.DeserializeAsync(GeneralSettingsFilePath);
                    // The serializer adds the saved extensions to the defaults that the
                    // constructor filled in, so each extension is kept once.
                    if (settings != null)
                        settings.ServerRenderingFileExtensions = settings.ServerRenderingFileExtensions.Distinct().ToList();
                    return settings;
                }
                else
                {
                    return new GeneralSettings();
                }
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "GeneralSettings", "LoadAsync", e.Message);
            }

            return new GeneralSettings();
        }

        public static bool DoesGeneralSettingsFileExist()
        {
            return File.Exists(GeneralSettingsFilePath);
        }
    }
}
