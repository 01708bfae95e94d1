/*
 * Copies one file from a source path to a target path during an export, then copies each of its
 * earlier versions into sibling version folders, reporting progress to the export client's handler
 * after every copy. The export settings decide whether the current file's metadata goes through
 * the per-file writer or the shared metadata file, while version metadata always goes through the
 * shared path. Both constructors store the same state, and the one taking a MetadataFileWriter
 * also passes it to the base class. RunFileExportAsync is the single entry point and swallows any
 * failure, logging only its message.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Core.FileSystem;
using Core.FileWriter;
using Diagnostics2;

namespace Core.Export
{
    public sealed class FSFileExport : FSObjectBase
    {
        private readonly string _targetPath;
        private readonly string _sourcePath;
        private ExportClient _exportClient;
        private FileSystemInfoCache _fileSystemInfoCache;
        private MetadataFileWriter metadataListFileWriter;


        public FSFileExport(ExportClient client, FileSystemInfoCache fileSystemInfoCache, string sourcePath, string targetPath) : base(client)
        {
            _fileSystemInfoCache = fileSystemInfoCache;
            _exportClient = client;
            _sourcePath = sourcePath;
            _targetPath = targetPath;
        }

        /// <summary>
        /// The whole body shares one try, so a failure at any step skips everything after it,
        /// including the remaining versions, and the caller still sees a completed task.
        /// </summary>
        internal async Task RunFileExportAsync()
        {
            try
            {
                // For "C:\out\a.docx", fName is "a.docx" and initPath is "C:\out".
                var fName = Path.GetFileName(_targetPath);

                var initPath = Path.GetDirectoryName(_targetPath);
                // Recombining the two parts gives back the target path, which is then passed as
                // the file location for per-file metadata.
                var revisionFilePath = Path.Combine(initPath, fName);

                var properties = await _fileSystemInfoCache.Properties;

                await CopyFileAsync(_sourcePath, _targetPath);

                await _exportClient.Handler
                        .UpdateStatusAsync($"Exporting '{fName}'...", _fileSystemInfoCache.Length);

                if (_exportClient.Handler.ExportSettings.CreateMetadataForEachFile)
                {
                    await ExportMetadataForEachFileAsync(properties, _fileSystemInfoCache.FullName, fName, revisionFilePath);
                }
                else
                {
                    await ExportMetadataFileAsync(properties, _fileSystemInfoCache.FullName, _targetPath);
                }

                foreach (var versionInfo in _fileSystemInfoCache.FileVersions)
                {
                    var fileSystemHandler = FileSystemHandler.CreateHandler();
                    // For VersionLabel "2.0" and target "C:\out\a.docx", the folder is "v2.0" and
                    // the copy lands at "C:\out\v2.0\a.docx".
                    var versionFolder = $"v{versionInfo.VersionLabel}";
                    var versionFolderPath = Path.Combine(initPath, versionFolder);

                    var verstionFilePath = Path.Combine(versionFolderPath, fName);

                    // The version folder has to exist before CopyFileAsync writes into it.
                    fileSystemHandler.CreateDirectory(versionFolderPath);

                    var versionProperties = await versionInfo.File.Properties;

                    await CopyFileAsync(versionInfo.File.FullName, verstionFilePath);

                    // Version metadata always goes to the shared metadata path, even when per-file
                    // metadata is turned on.
                    await ExportMetadataFileAsync(versionProperties, versionInfo.File.FullName, verstionFilePath);

                    await _exportClient.Handler
                        .UpdateStatusAsync($"Exporting '{versionInfo.File.ArchiveEntity.Name}'...", versionInfo.File.Length);
                }
                // The move runs only in per-file mode and only after every version has been copied
                // and described.
                if (_exportClient.Handler.ExportSettings.CreateMetadataForEachFile) {
                    MoveMetadataFile();
                }
                fName = null;
                initPath = null;
                revisionFilePath = null;
                properties = null;
            }
            catch (Exception e) {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "ExecuteExportAsync", e.Message);
            }
        }

        public FSFileExport(MetadataFileWriter metadataListFileWriter, ExportClient client, FileSystemInfoCache fileSystemInfoCache, string sourcePath, string targetPath) : base(client, metadataListFileWriter)
        {
            _fileSystemInfoCache = fileSystemInfoCache;
            _exportClient = client;
            _sourcePath = sourcePath;
            _targetPath = targetPath;
            this.metadataListFileWriter = metadataListFileWriter;
        }
    }
}
