/*
 * Exports archived content, read from configuration folders on disk, into a folder tree under the
 * target path, in two families: teams with their channels, and webs with their lists.
 * ExecuteTeamsAsync loads a team cache and then exports either one channel or every channel of the
 * team. ExecuteExportAsync loads a web cache and then exports either one list or the whole web,
 * recursing into its sub-webs. Every path and mode comes from client.Handler.ExportSettings.
 * Failures are logged through ErrorLogger with an empty Guid and the method name instead of being
 * rethrown, except when ExecuteExportAsync fails to build its own web cache.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Core.Archive.Teams;
using Core.Archive;
using Core.FileSystem;
using Core.Export.Model;
using ChannelExport;
using Diagnostics2;

namespace Core.Export
{
    public class FSElementCreator
    {
        #region Fields

        /// <summary>
        /// Supplies the handler whose ExportSettings decide every path and export type, and is
        /// handed on unchanged to each ChannelExporter and FSListExport.
        /// </summary>
        private readonly ExportClient client;
        /// <summary>
        /// Created once per instance by the factory and used to create each target folder before an
        /// exporter writes into it.
        /// </summary>
        protected readonly FileSystemHandler FileSystem;

        #endregion Fields

        #region Constructor

        public FSElementCreator(ExportClient client)
        {
            this.client = client;
            FileSystem = FileSystemHandler.CreateHandler();
        }
        #endregion Constructor

        #region Private Methods

        #region -- Export Team --l
        /// <summary>
        /// Channel and Team are tested by two separate ifs rather than else-if, so any other type
        /// only builds the team cache. Any exception, including one from building the cache, is
        /// logged and swallowed here.
        /// </summary>
        internal async Task ExecuteTeamsAsync()
        {
            try {
                var teamcache = await Core.Archive.Teams.ArchiveTeamCache.CreateCache(FileSystemTraversorFactory.
                                                                        CreateTraversor(FileSystemFolderTraversalType.
                                                                        RegularFolderTraversal).
                                                                        CreateDirectoryCache(this.client.Handler.ExportSettings.TeamConfigPath));

                if (this.client.Handler.ExportSettings.Type == ExportType.Channel)
                {
                    await ProcessChannelAsync(teamcache);
                }

                if (this.client.Handler.ExportSettings.Type == ExportType.Team)
                {
                    string targetpath = this.client.Handler.ExportSettings.TargetPath;

                    await EnumerateTeamsAsync(teamcache, targetpath);
                }
            } catch (Exception ex) {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "ExecuteTeamsAsync", new[] { ex.Message });
            }
        }

        /// <summary>
        /// The team folder is the team's DisplayName under targetPath, e.g. "C:\out" and "Sales"
        /// give "C:\out\Sales", and all channels go inside it. A null team exports nothing.
        /// </summary>
        private async Task EnumerateTeamsAsync(ArchiveTeamCache parentTeam, string targetPath)
        {
            try
            {
                if (parentTeam != null)
                {
                    var path = Path.Combine(targetPath, parentTeam.DisplayName);
                    this.FileSystem.CreateDirectory(path);

                    await EnumerateChannelAsync(parentTeam, path);
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "ProcessWebAsync", new[] { ex.Message });
            }

        }

        private async Task EnumerateChannelAsync(ArchiveTeamCache parentTeam, string path)
        {
            try
            {
                var targetchannels = await parentTeam.AllChannels;

                // Each channel has its own try block, so one failing channel is logged and the
                // loop moves on. The outer catch only covers failure to obtain the channel
                // collection.
                foreach (var targetchannel in targetchannels)
                {
                    try {
                    if (targetchannel != null)
                    {
                        // Colons are replaced because ':' is not valid in a Windows path segment,
                        // e.g. "Q1: Plans" becomes the folder "Q1_ Plans".
                        var targetpath = Path.Combine(path,
                            targetchannel.Name.Replace(':', '_'));

                        this.FileSystem.CreateDirectory(targetpath);

                        // The export is awaited first and the flush second, and both finish before
                        // the exporter is disposed at the end of the using block.
                        using (var file = new
                            ChannelExporter(this.client, targetchannel, targetpath))
                        {
                            await file.ExportChannelAsync();
                            await file.FlushAsync();
                        }

                    }
                    } catch (Exception ex) {
                        ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "EnumerateChannelAsync", new string[] { ex.Message });
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "EnumerateChannelAsync", new string[] { ex.Message });
            }


        }

        /// <summary>
        /// Loads a single channel from ChannelConfigPath with the team cache as its parent. Its
        /// folder goes directly under TargetPath, with no team folder in between.
        /// </summary>
        private async Task ProcessChannelAsync(ArchiveTeamCache parentTeam)
        {
            try
            {
                var targetchannel = await ArchiveChannelCache.CreateCache(FileSystemTraversorFactory.
                                                                        CreateTraversor(FileSystemFolderTraversalType.
                                                                        RegularFolderTraversal).
                                                                        CreateDirectoryCache(this.client.Handler.ExportSettings.ChannelConfigPath), parentTeam);


                var targetpath = Path.Combine(this.client.Handler.ExportSettings.TargetPath,
                    targetchannel.Name.Replace(':', '_'));

                this.FileSystem.CreateDirectory(targetpath);

                using (var file = new
                    ChannelExporter(this.client, targetchannel, targetpath))
                {
                    await file.ExportChannelAsync();
                    await file.FlushAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "ProcessChannelAsync", new[] { ex.Message });
            }


        }
        #endregion

        #region -- Export Sites --

        /// <summary>
        /// Unlike the team path, this method has no catch, so a failure while building the web
        /// cache reaches the caller. Types other than List and Web do nothing after the cache is
        /// built.
        /// </summary>
        internal async Task ExecuteExportAsync()
        {
            // This single traversor builds the web cache and is passed to ProcessListAsync, which
            // reuses it to read the list configuration.
            FileSystemTraversor traversor = FileSystemTraversorFactory.
                                                 CreateTraversor(FileSystemFolderTraversalType.
                                                 RegularFolderTraversal);


            var sourceWeb = await Core.Archive.ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(this.client.Handler.ExportSettings.WebConfigPath));

            if (this.client.Handler.ExportSettings.Type == ExportType.List)
            {
                await ProcessListAsync(sourceWeb, traversor);
            }
            else if (this.client.Handler.ExportSettings.Type == ExportType.Web)
            {
                string targetpath = this.client.Handler.ExportSettings.TargetPath;

                await ProcessWebAsync(sourceWeb, targetpath);
            }
        }

        /// <summary>
        /// The web folder is named by the web's Title under the given path, and everything for that
        /// web is nested inside it. A null web is skipped.
        /// </summary>
        private async Task ProcessWebAsync(ArchiveWebCache sourceWeb, string path)
        {
            try
            {
                if (sourceWeb != null)
                {
                    var webpath = Path.Combine(path, sourceWeb.Title);
                    this.FileSystem.CreateDirectory(webpath);

                    await EnumerateWebAsync(sourceWeb, webpath);
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "ProcessWebAsync", new[] { ex.Message });
            }

        }

        private async Task EnumerateWebAsync(ArchiveWebCache sourceWeb, string path)
        {
            try
            {
                // This web's lists are exported before its sub-webs are visited.
                await EnumerateListAsync(sourceWeb, path);

                var targetWebs = await sourceWeb.SubWebs;

                // Each sub-web is handled by a new FSElementCreator sharing the same client and is
                // placed inside the current web's folder, e.g. web "Root" with sub-web "HR" gives
                // "out\Root\HR". The recursion continues through every level of sub-webs.
                foreach (var sWeb in targetWebs)
                {
                    await new FSElementCreator(this.client).ProcessWebAsync(sWeb, path);
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "EnumerateWebAsync", new[] { ex.Message });
            }


        }

        private async Task EnumerateListAsync(ArchiveWebCache sourceWeb, string path)
        {
            try
            {
                var lists = await sourceWeb.AllLists;

                foreach (var sList in lists)
                {
                    // A list that fails is logged and the remaining lists are still exported.
                    try
                    {
                        if (sList != null)
                        {
                            // Each list gets a folder named by its Title inside the web folder.
                            var targetpath = Path.Combine(path, sList.Title);
                            var sWebPath = sourceWeb.ElementContentFolderPath;
                            // The list's source content is read from a folder named by the string
                            // form of the list ID inside the web's ElementContentFolderPath.
                            var contentpath = Path.Combine(sWebPath, sList.ID.ToString());

                            this.FileSystem.CreateDirectory(targetpath);
                            FSListExport flist = new FSListExport(client, sList, contentpath, targetpath);
                            // When CreateMetadataForEachFile is false, the metadata operation runs
                            // before ExecuteAsync and MoveMetadataFile2 runs after it. When it is
                            // true, only ExecuteAsync runs.
                            if (!this.client.Handler.ExportSettings.CreateMetadataForEachFile)
                                await flist.ExecuteMetaDataOperationAsync();
                            await flist.ExecuteAsync();
                            if (!this.client.Handler.ExportSettings.CreateMetadataForEachFile)
                                flist.MoveMetadataFile2();
                        }
                    }
                    catch (Exception ex)
                    {
                        // The null-conditional keeps logging working even if the failure involves
                        // a missing list, and the title identifies which list failed.
                        ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "EnumerateListAsync", new string[] { sList?.Title, ex.Message });
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "EnumerateListAsync", new string[] { ex.Message });
            }


        }
        #endregion

        #region --- List Export ---

        /// <summary>
        /// Exports a single list whose configuration is read from ListConfigPath with the web cache
        /// as its parent. The content path is taken directly from AbsolutePath in the settings
        /// rather than built from the list ID as in EnumerateListAsync.
        /// </summary>
        private async Task ProcessListAsync(ArchiveWebCache sourceWeb, FileSystemTraversor traversor)
        {
            try
            {
                
                if (sourceWeb != null)
                {

                    var sList = await ArchiveListCache.CreateCache(traversor.
                                                                   CreateDirectoryCache(this.client.Handler.ExportSettings.ListConfigPath), 
                                                                   sourceWeb);

                  

                    // A null list cache exports nothing, and no folder is created.
                    if (sList != null)
                    {
                        string listFolder = sList.Title;
                        // The list folder goes directly under TargetPath, with no web folder above
                        // it.
                        var targetpath = Path.Combine(this.client.Handler.ExportSettings.TargetPath, listFolder);
                        var contentpath = this.client.Handler.ExportSettings.AbsolutePath;

                        this.FileSystem.CreateDirectory(targetpath);
                        FSListExport flist = new FSListExport(client, sList, contentpath, targetpath);
                        // Same ordering as in EnumerateListAsync: the metadata step runs before
                        // the list export and MoveMetadataFile2 runs after it, both only when
                        // per-file metadata is disabled.
                        if(!this.client.Handler.ExportSettings.CreateMetadataForEachFile)
                            await flist.ExecuteMetaDataOperationAsync();
                        await flist.ExecuteAsync();
                        if (!this.client.Handler.ExportSettings.CreateMetadataForEachFile)
                            flist.MoveMetadataFile2();
                    }

                }

            }
            catch (Exception ex)
            {
                // Any failure while loading or exporting the single list is logged here and not
                // rethrown.
                ErrorLogger.Instance().WriteError(Guid.Empty, "FSElementCreator", "ProcessListAsync", new[] { ex.Message });
            }


        }

        #endregion --- List Export ---
        #endregion Private Methods



    }
}
