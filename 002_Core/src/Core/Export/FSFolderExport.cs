/*
 * Exports one source folder, described by a cached file-system entry, into a target folder on
 * disk. RunTraversal walks the source recursively through the client's traversor and sends each
 * entry to OnTraversalItemAsync, which creates folders, exports eight-digit-named entries as list
 * items and copies other files. ExportFolderContents writes the folder's own metadata, either per
 * file or through a shared list writer, depending on CreateMetadataForEachFile. Exceptions from
 * traversal and folder metadata are logged, not rethrown.
 */
namespace Core.Export
{
    using Core.FileSystem;
    using Core.FileWriter;
    using Diagnostics2;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Threading.Tasks;

    public sealed class FSFolderExport : FSObjectBase
    {

        /// <summary>
        /// Created per instance and used only to create directories; it is separate from
        /// client.Handler, which supplies the export settings.
        /// </summary>
        protected readonly FileSystemHandler Handler;
        private ExportClient client;
        private FileSystemInfoCache _filesystemInfoCache;
        /// <summary>
        /// Root for exported items and files and the bound they are checked against; folders are
        /// checked against ExportSettings.TargetPath instead.
        /// </summary>
        private readonly string filePath;
        /// <summary>
        /// Stays null with the first constructor; nested exports receive it only when
        /// CreateMetadataForEachFile is false.
        /// </summary>
        private MetadataFileWriter metadataListFileWriter;

        public FSFolderExport(ExportClient client, FileSystemInfoCache filesystemInfoCache, string targetFolderPath) : base(client)
        {
            this._filesystemInfoCache = filesystemInfoCache;
            this.client = client;
            this.Handler = FileSystemHandler.CreateHandler();
            this.filePath = targetFolderPath;
        }

        /// <summary>
        /// Shares one metadata list writer with the base class and with every nested item and file
        /// export this instance creates.
        /// </summary>
        public FSFolderExport(MetadataFileWriter metadataListFileWriter, ExportClient client, FileSystemInfoCache filesystemInfoCache, string targetFolderPath) : base(client, metadataListFileWriter)
        {
            this._filesystemInfoCache = filesystemInfoCache;
            this.client = client;
            this.Handler = FileSystemHandler.CreateHandler();
            this.filePath = targetFolderPath;
            this.metadataListFileWriter = metadataListFileWriter;
        }

        internal async Task RunTraversal()
        {
            await this.TraverseFileSystemAsync();
        }

        private async Task TraverseFileSystemAsync()
        {
            try
            {
                string filterPath = _filesystemInfoCache.FullName;
                // Visits files and folders at every depth below the cached entry's full path,
                // matching "*.*", and awaits OnTraversalItemAsync for each one.
                await client.Traversor.TraverseAsync(filterPath, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive, this.OnTraversalItemAsync, "*.*");
            }
            catch (Exception ex)
            {
                // Only the message is logged, and an exception ends the whole traversal.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPFolderExport", "ExecuteExportAsync", ex.Message);
            }
        }

        internal async Task ExportFolderContents()
        {
            try
            {
                // The last path segment becomes the folder name. A path with no backslash gives
                // LastIndexOf -1, which throws and is logged below.
                string FolderName = filePath.Substring(filePath.LastIndexOf("\\")).TrimStart('\\');
                // Properties is awaited because the cache exposes it as a task.
                Dictionary<string, string> Properties = await this._filesystemInfoCache.Properties;

                if (client.Handler.ExportSettings.CreateMetadataForEachFile)
                {
                    await ExportMetadataForEachFileAsync(Properties, _filesystemInfoCache.FullName, FolderName, filePath);
                    // Runs only after the per-file metadata has been written, so the file it moves
                    // already exists.
                    MoveMetadataFile();
                }
                else
                {
                    await ExportMetadataFileAsync(Properties, _filesystemInfoCache.FullName, filePath);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSFolderExport", "ExportFolderContents", ex.Message);
            }
        }

        private async Task<FileSystemTraversalCallbackResult> OnTraversalItemAsync(FileSystemInfoCache SourceInfo, string relativeAddress, NameLiteral nameLiteral)
        {
            // Prefixes the exported folder's own name and normalises slashes: for a folder named
            // "Docs", "" becomes "Docs" and "a/b" becomes "Docs\a\b".
            if (string.IsNullOrWhiteSpace(relativeAddress))
            {
                relativeAddress = _filesystemInfoCache.Name;
            }
            else
            {
                relativeAddress = _filesystemInfoCache.Name + "\\" + relativeAddress;
            }
            relativeAddress = relativeAddress.Replace("/", "\\");

            if (SourceInfo.IsDirectory)
            {
                // With TargetPath "C:\out", relative "Docs\a" and name "b", this gives
                // "C:\out\Docs\a\b".
                string directoryPath = Path.Combine(client.Handler.ExportSettings.TargetPath, relativeAddress, SourceInfo.Name);
                if (!IsWithinFolder(client.Handler.ExportSettings.TargetPath, directoryPath))
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSFolderExport", "OnTraversalItemAsync", "Skipped folder outside the export folder: " + directoryPath);
                    return FileSystemTraversalCallbackResult.Continue;
                }
                this.Handler.CreateDirectory(directoryPath);
            }
            else
            {
                string entityName = SourceInfo.ArchiveEntity.Name;
                string baseName = Path.GetFileNameWithoutExtension(entityName);
                int itemId = 0;
                // Picks list items: the base name must equal its integer padded to at least eight
                // digits. "00000042.xml" parses to 42, formats back to "00000042" and matches,
                // while "42.xml" gives "42" against "00000042" and is treated as a plain file.
                if (int.TryParse(baseName, out itemId) && string.Equals(baseName, string.Format("{0:00000000}", itemId), StringComparison.InvariantCultureIgnoreCase))
                {
                    Dictionary<string, string> properties = await SourceInfo.Properties;
                    string title = string.Empty;
                    // When the item has no Title, title is set to empty and Path.Combine drops it, so
                    // itemPath becomes the item's containing folder.
                    properties.TryGetValue("Title", out title);
                    title = title ?? string.Empty;
                    // The item's Title becomes the last segment of its target path.
                    string itemPath = Path.Combine(filePath, relativeAddress, title);
                    if (!IsWithinFolder(filePath, itemPath))
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSFolderExport", "OnTraversalItemAsync", "Skipped item outside the export folder: " + itemPath);
                        return FileSystemTraversalCallbackResult.Continue;
                    }
                    if (SourceInfo.IsDirectory)
                    {
                        this.Handler.CreateDirectory(itemPath);
                    }
                    else
                    {
                        FSListItemExport listItemExport = null;
                        // With per-file metadata each item writes its own; otherwise it appends to
                        // the shared list writer.
                        if (client.Handler.ExportSettings.CreateMetadataForEachFile)
                        {
                            listItemExport = new FSListItemExport(client, SourceInfo, itemPath, title);
                        }
                        else
                        {
                            listItemExport = new FSListItemExport(metadataListFileWriter, client, SourceInfo, itemPath, title);
                        }
                        // The callback returns only after the item export has finished.
                        await listItemExport.RunExportAsync();
                    }
                }
                else
                {
                    // Plain files keep their archive entity name under the relative folder.
                    string targetFilePath = Path.Combine(filePath, relativeAddress, entityName);
                    if (!IsWithinFolder(filePath, targetFilePath))
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSFolderExport", "OnTraversalItemAsync", "Skipped file outside the export folder: " + targetFilePath);
                        return FileSystemTraversalCallbackResult.Continue;
                    }
                    FSFileExport fileExport = null;
                    if (client.Handler.ExportSettings.CreateMetadataForEachFile)
                    {
                        // Per-file metadata export, with no shared writer passed.
                        fileExport = new FSFileExport(client, SourceInfo, SourceInfo.FullName, targetFilePath);
                    }
                    else
                    {
                        fileExport = new FSFileExport(metadataListFileWriter, client, SourceInfo, SourceInfo.FullName, targetFilePath);
                    }
                    // The callback returns only after the file export has finished.
                    await fileExport.RunFileExportAsync();
                }
            }
            // Continue is returned for skipped entries as well, so one bad path never stops the
            // traversal.
            return FileSystemTraversalCallbackResult.Continue;
        }

        /// <summary>
        /// Both paths are resolved with GetFullPath, so ".." segments are collapsed before
        /// comparing, and an empty path resolves to the current directory. A trailing separator is
        /// added to both, so "C:\out2" is not inside "C:\out\", while the folder itself counts as
        /// inside. For example, "C:\out\..\x" resolves to "C:\x\" and fails. The comparison ignores
        /// case.
        /// </summary>
        private static bool IsWithinFolder(string baseFolder, string path)
        {
            string separator = Path.DirectorySeparatorChar.ToString();
            string root = Path.GetFullPath(string.IsNullOrEmpty(baseFolder) ? "." : baseFolder);
            if (!root.EndsWith(separator, StringComparison.Ordinal))
            {
                root += separator;
            }
            string full = Path.GetFullPath(string.IsNullOrEmpty(path) ? "." : path);
            if (!full.EndsWith(separator, StringComparison.Ordinal))
            {
                full += separator;
            }
            return full.StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
    }
}
