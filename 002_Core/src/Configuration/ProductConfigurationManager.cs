/*
 * Keeps one ProductConfiguration in memory and moves it to and from an XML file named
 * Archiver.config under the common application data folder, using XmlSerializationManager for both
 * the sync and async paths. The file path is fixed at construction. Load or LoadAsync replace the
 * in-memory object, Save or SaveAsync write it out, and Configuration exposes whichever object was
 * set last. A new instance starts with defaults, so calling Save before Load writes those defaults
 * to disk.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Core.Utilities;
using Core;
using Diagnostics2;

namespace Configuration
{
    #region ProductConfigurationManager

    internal class ProductConfigurationManager
    {
        public ProductConfigurationManager()
        {
            configuration = new ProductConfiguration();
            configurationFilePath = Path.Combine(Product.CommonApplicationDataFolderPath, "Archiver.config");
        }

        #region File Management

        public bool DoesConfigurationFileExist()
        {
            return File.Exists(configurationFilePath);
        }

        public void Save()
        {
            XmlSerializationManager<ProductConfiguration>.Serialize(configuration, configurationFilePath);
        }

        public Task SaveAsync()
        {
            return XmlSerializationManager<ProductConfiguration>.SerializeAsync(configuration, configurationFilePath);
        }

        /// <summary>
        /// Returns true both when the file was read and when it is missing, in which case defaults
        /// are used. Returns false only when reading or deserializing threw; then defaults replace
        /// the current object and the error is logged with the file path.
        /// </summary>
        public bool Load()
        {
            bool result = true;
            try
            {
                if (File.Exists(configurationFilePath))
                {
                    configuration = XmlSerializationManager<ProductConfiguration>.Deserialize(configurationFilePath);
                }
                else
                {
                    configuration = new ProductConfiguration();
                }
            }
            catch (Exception _)
            {
                result = false;
                configuration = new ProductConfiguration();
                ErrorLogger
                        .GetInstance()
                        .WriteError(
                            Guid.Empty,
                            "ProductConfigurationManager",
                            "Load",
                            configurationFilePath,
                            _.Message
                        );
            }

            return result;
        }

        /// <summary>
        /// Follows the same rules as Load. ConfigureAwait(false) lets the continuation run off the
        /// caller's synchronization context, so the assignment after the await may happen on a
        /// thread-pool thread.
        /// </summary>
        public async Task<bool> LoadAsync()
        {
            bool result = true;
            try
            {
                if (File.Exists(configurationFilePath))
                {
                    configuration = await XmlSerializationManager<ProductConfiguration>.DeserializeAsync(configurationFilePath).ConfigureAwait(false);
                }
                else
                {
                    configuration = new ProductConfiguration();
                }
            }
            catch (Exception _)
            {
                result = false;
                configuration = new ProductConfiguration();
                ErrorLogger
                        .GetInstance()
                        .WriteError(
                            Guid.Empty,
                            "ProductConfigurationManager",
                            "LoadAsync",
                            configurationFilePath,
                            _.Message
                        );
            }

            return result;
        }

        #endregion

        /// <summary>
        /// Returns the live object held in the field, so edits made through it are what Save
        /// writes.
        /// </summary>
        public ProductConfiguration Configuration
        {
            get
            {
                return configuration;
            }
        }

        private ProductConfiguration configuration;
        private readonly string configurationFilePath;
    }

    #endregion ProductConfigurationManager
}
