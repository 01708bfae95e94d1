/*
 * Exports a list item as a folder: it creates the target directory, copies each attachment into
 * it, and writes the item's metadata plus one metadata entry per earlier version, all against that
 * same directory. Progress goes to the export client's handler, first with a zero length for the
 * item itself, then with each attachment's length. The export settings decide whether item
 * metadata uses the per-file writer or the shared metadata file, while version metadata always
 * uses the shared one. RunExportAsync is the entry point and only awaits the private worker, which
 * logs and swallows any failure.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Core.FileSystem;
using Core.FileWriter;
using Diagnostics2;

namespace Core.Export
{
    public class FSListItemExport : FSObjectBase
    {
        private MetadataFileWriter metadataListFileWriter;
        private readonly FileSystemInfoCache _fileSystemInfoCache;
        private ExportClient _exportClient;
        private string _targetPath;
        private string _fileName;

        public FSListItemExport(ExportClient client, FileSystemInfoCache fileSystemInfoCache, String targetPath, string fileName) : base(client)
        {
            _fileSystemInfoCache = fileSystemInfoCache;
            _exportClient = client;
            _targetPath = targetPath;
            _fileName = fileName;
        }

        internal async Task RunExportAsync()
        {
            await ExecuteExportAsync();
        }

        private async Task ExecuteExportAsync()
        {
            try
            {
                // The item itself is reported with a length of zero, so only attachments add bytes
                // to the progress.
                await _exportClient.Handler
                    .UpdateStatusAsync($"Exporting '{_fileName}'...", 0);

                var properties = await _fileSystemInfoCache.Properties;

                // The directory has to exist before attachments are written into it and before
                // metadata is written against it.
                FileHandler.CreateDirectory(_targetPath);

                var attachments = await _fileSystemInfoCache.Attachments;
                foreach (var att in attachments)
                {
                    // The traversor wraps each attachment in a file cache, which supplies the
                    // name, length and read stream used below.
                    var attCache = _exportClient.Traversor.CreateFileCache(att);
                    // For target "C:\out\item1" and an attachment named "a.pdf", the copy lands at
                    // "C:\out\item1\a.pdf".
                    var attachmentPath = Path.Combine(_targetPath, attCache.Name);
                    await ExportAttachmentAsync(attCache, attachmentPath);

                    await _exportClient.Handler
                        .UpdateStatusAsync($"Exporting '{attCache.Name}'...", attCache.Length);
                }

                if (_exportClient.Handler.ExportSettings.CreateMetadataForEachFile)
                {
                    await ExportMetadataForEachFileAsync(properties, _fileSystemInfoCache.FullName, _fileName, _targetPath);
                }
                else
                {
                    await ExportMetadataFileAsync(properties, _fileSystemInfoCache.FullName, _targetPath);
                }

                // Versions add only metadata entries, and no version content is copied.
                foreach (var versionInfo in _fileSystemInfoCache.FileVersions)
                {
                    var versionProperties = await versionInfo.File.Properties;
                    await ExportMetadataFileAsync(versionProperties, versionInfo.File.FullName, _targetPath);
                }

                // Unlike the file export, this moves the metadata file whatever the per-file
                // setting is.
                MoveMetadataFile();

                properties = null;
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListItemExport", "ExecuteExportAsync", e.Message);
            }
        }

        public FSListItemExport(MetadataFileWriter metadataListFileWriter, ExportClient client, FileSystemInfoCache fileSystemInfoCache, String targetPath, string fileName) : base(client, metadataListFileWriter)
        {
            _fileSystemInfoCache = fileSystemInfoCache;
            _exportClient = client;
            _targetPath = targetPath;
            _fileName = fileName;
            this.metadataListFileWriter = metadataListFileWriter;
        }

        /// <summary>
        /// Errors are caught here, so a failing attachment is logged and the caller's loop goes on
        /// with the next one.
        /// </summary>
        private async Task ExportAttachmentAsync(FileSystemInfoCache attachmentCache, string attachmentPath)
        {
            try
            {
                using (var inStream = attachmentCache.OpenRead())
                {
                    using (var outStream = FileHandler.CreateFile(attachmentPath))
                    {
                        await inStream.CopyToAsync(outStream);

                        await outStream.FlushAsync();
                        outStream.Close();
                    }
                    await inStream.FlushAsync();
                    inStream.Close();
                }
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListItemExport", "ExportAttachmentAsync", e.Message);
            }
        }
    }
}
