/*
 * Runs one export whose kind is chosen by ExportSettings.Type. RunExportAsync first calls
 * GetSourceInfoCacheAsync, which, for every type other than List and Web, mounts the archive web
 * and list on the shared Traversor, and for File, Folder and ListItem also builds a cache of the
 * source entry. RunExportAsync then hands off to a per-type exporter: FSElementCreator for Web,
 * List, Team and Channel, FSFileExport, FSFolderExport or FSListItemExport for single entries, and
 * ChannelExporter for Messages. Failures are logged through ErrorLogger and not rethrown.
 */
using ChannelExport;
using Core.Archive;
using Core.Archive.Teams;
using Core.Export.Model;
using Core.FileSystem;
using Diagnostics2;
using IdSequence;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Core.Export
{
    public class ExportClient
    {
        /// <summary>
        /// Used here only to create output directories for the Folder and Messages exports.
        /// </summary>
        protected readonly FileSystemHandler FileSystem;
        internal readonly ExportHandler Handler;
        /// <summary>
        /// Created per client instance; MountArchiveSiteAndListAsync stores the current web and
        /// containing list on it before the source caches are created from it.
        /// </summary>
        internal FileSystemTraversor Traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
        public ExportClient(ExportHandler handler)
        {
            this.Handler = handler;
            this.FileSystem = FileSystemHandler.CreateHandler();
        }
        internal async Task RunExportAsync()
        {
            try
            {
                // Runs for every export type; the result is null for types other than File, Folder
                // and ListItem, and also when resolving fails.
                FileSystemInfoCache fsicCached = await this.GetSourceInfoCacheAsync();

                if(this.Handler.ExportSettings.Type == ExportType.Web || this.Handler.ExportSettings.Type == ExportType.List)
                   await new FSElementCreator(this).ExecuteExportAsync();

                else if (this.Handler.ExportSettings.Type == ExportType.File)
                {
                    // A null cache means resolving failed and was already logged, so the export
                    // ends without output.
                    if (fsicCached == null) return;
                    string name = fsicCached.ArchiveEntity.Name;
                    // The file export goes into a folder named after the archive entity, e.g.
                    // TargetPath C:\out and name Report.docx give C:\out\Report.docx.
                    string folderToExport = Path.Combine(this.Handler.ExportSettings.TargetPath, name);
                    string sourceTitle = this.Handler.ExportSettings.AbsolutePath;
					await new FSFileExport(this, fsicCached, sourceTitle, folderToExport).RunFileExportAsync();
                }
                else if (this.Handler.ExportSettings.Type == ExportType.Folder)
                {
                    if (fsicCached == null) return;
                    string name = fsicCached.ArchiveEntity.Name;
                    string folderToCreate = Path.Combine(this.Handler.ExportSettings.TargetPath, name);
                    this.FileSystem.CreateDirectory(folderToCreate);
                    // With a single metadata file for the whole list,
                    // ExecuteMetaDataOperationAsync must finish before MetadataWriter is read and
                    // passed to the traversal, and MoveMetadataFile2 runs only after the traversal
                    // completes.
                    if(!this.Handler.ExportSettings.CreateMetadataForEachFile)
                    {
                        // Same path as folderToCreate, so the list metadata sits beside the
                        // exported folder's files.
                        string pathForListConfiguration = Path.Combine(this.Handler.ExportSettings.TargetPath, name);
                        FSListExport listExportProject = new FSListExport(this, fsicCached.ContainingList, pathForListConfiguration);
                            await listExportProject.ExecuteMetaDataOperationAsync();
                        await new FSFolderExport(listExportProject.MetadataWriter, this, fsicCached, this.Handler.ExportSettings.TargetPath).RunTraversal();
						listExportProject.MoveMetadataFile2();
                        listExportProject = null;
                    }
                    else
                    {
                        // Without a shared writer, FSFolderExport is built without list-level
                        // metadata.
                        await new FSFolderExport(this, fsicCached, this.Handler.ExportSettings.TargetPath).RunTraversal();
                    }
                }
                else if (this.Handler.ExportSettings.Type == ExportType.ListItem)
                {
                    if (fsicCached == null) return;
                    Dictionary<string, string> properties = await fsicCached.Properties;
                    string source = string.Empty;
                    // TryGetValue sets source to null when "Title" is missing, so the next line
                    // restores an empty string; with an empty title, folderToExport equals
                    // TargetPath.
                    properties.TryGetValue("Title", out source);
                    source = source ?? string.Empty;
                    string folderToExport = Path.Combine(this.Handler.ExportSettings.TargetPath, source);
                    await new FSListItemExport(this, fsicCached, folderToExport, source).RunExportAsync();
                }
                else if (this.Handler.ExportSettings.Type == ExportType.Team || this.Handler.ExportSettings.Type == ExportType.Channel)
                {
                    // create the team or channel Root
                    await new FSElementCreator(this).ExecuteTeamsAsync();
                }
                else if (this.Handler.ExportSettings.Type == ExportType.Messages)
                {
                    // Team and channel configs are read with regular folder traversal, not the
                    // client's archive traversor.
                    var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                    ArchiveTeamCache parentTeam = await ArchiveTeamCache.CreateCache(traversor.CreateDirectoryCache(this.Handler.ExportSettings.TeamConfigPath));
                    ArchiveChannelCache channel = await ArchiveChannelCache.CreateCache(traversor.CreateDirectoryCache(this.Handler.ExportSettings.ChannelConfigPath), parentTeam);

                    // Colons are replaced because ':' is not allowed in Windows file names, e.g.
                    // channel "General:Ops" becomes folder "General_Ops".
                    string outputPath = Path.Combine(this.Handler.ExportSettings.TargetPath, channel.Name.Replace(':', '_'));
                    this.FileSystem.CreateDirectory(outputPath);

                    // FlushAsync runs only after all messages are exported, and the using block
                    // disposes the exporter even if either call throws.
                    using (ChannelExporter export = new ChannelExporter(this, channel, outputPath))
                    {
                        await export.ExportMessageAsync();
                        await export.FlushAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged; the exception is swallowed, so the caller sees a
                // completed task.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ExportClient), "ExecuteAsync", ex.Message);
            }
        }

        internal async Task<FileSystemInfoCache> GetSourceInfoCacheAsync()
        {
            try
            {
                FileSystemInfoCache fileCached = null;
                if (this.Handler.ExportSettings.Type != ExportType.List && this.Handler.ExportSettings.Type != ExportType.Web)
                    await this.MountArchiveSiteAndListAsync();

                string pathToUse = string.Empty;
                if (this.Handler.ExportSettings.Type == ExportType.File)
                {
                    // Takes the parent folder by cutting at the last backslash; a path without one
                    // makes Substring throw, which the catch below turns into a null result.
                    pathToUse = this.Handler.ExportSettings.AbsolutePath.Substring(0, this.Handler.ExportSettings.AbsolutePath.LastIndexOf('\\'));
                    FileSystemInfoCache pathInfoParent = this.Traversor.CreateDirectoryCache(pathToUse);
                    // Cuts at the last ".v" and appends ".metadata", e.g. C:\a\doc.docx.v3 becomes
                    // C:\a\doc.docx.metadata, the file the stub is built from.
                    string convertedPath = this.Handler.ExportSettings.AbsolutePath.Substring(0, this.Handler.ExportSettings.AbsolutePath.LastIndexOf(".v"));
                    fileCached = await this.Traversor.CreateFileCache(convertedPath + ".metadata").CreateStubFileAsync(pathInfoParent, false);
                }
                else if (this.Handler.ExportSettings.Type == ExportType.Folder)
                {
                    // Trailing backslashes are trimmed first so the parent is found, e.g. C:\a\b\
                    // gives parent C:\a and metadata file C:\a\b.folder.metadata.
                    pathToUse = this.Handler.ExportSettings.AbsolutePath.TrimEnd('\\');
                    pathToUse = pathToUse.Substring(0, pathToUse.LastIndexOf('\\'));
                    FileSystemInfoCache pathInfoParent = this.Traversor.CreateDirectoryCache(pathToUse);
                    pathToUse = this.Handler.ExportSettings.AbsolutePath.TrimEnd('\\');
                    var fileCachePath = pathToUse + ".folder.metadata";
                    fileCached = await this.Traversor.CreateFileCache(fileCachePath).CreateStubFileAsync(pathInfoParent, false);
                }
                else if (this.Handler.ExportSettings.Type == ExportType.ListItem)
                {
                    pathToUse = this.Handler.ExportSettings.AbsolutePath.Substring(0, this.Handler.ExportSettings.AbsolutePath.LastIndexOf('\\'));
                    FileSystemInfoCache pathInfoParent = this.Traversor.CreateDirectoryCache(pathToUse);
                    // For list items the absolute path itself is the cached file, with its folder
                    // as parent.
                    fileCached = await this.Traversor.CreateFileCache(this.Handler.ExportSettings.AbsolutePath).CreateStubFileAsync(pathInfoParent, false);
                }
                return fileCached;
            }
            catch (Exception ex)
            {
                // Failures are logged and fall through to return null, which the File, Folder and
                // ListItem branches treat as a reason to stop.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreClient", nameof(GetSourceInfoCacheAsync), ex.Message);
            }
            return null;
        }

        private async Task MountArchiveSiteAndListAsync()
        {
            try
            {
                // The web is mounted first; the list cache is created only when the web exists,
                // because the list cache is built with the web as its parent.
                Traversor.CurrentWeb = await ArchiveWebCache.CreateCache(Traversor.CreateDirectoryCache(this.Handler.ExportSettings.WebConfigPath));
                if (Traversor.CurrentWeb != null)
                    Traversor.ContainingList = await ArchiveListCache.CreateCache(Traversor.CreateDirectoryCache(this.Handler.ExportSettings.ListConfigPath), Traversor.CurrentWeb);
            }
            catch (Exception ex)
            {
                // Errors are logged, not rethrown, so source resolution continues with whatever
                // web and list were set.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreClient", nameof(MountArchiveSiteAndListAsync), ex.Message);
            }
        }
    }
}
