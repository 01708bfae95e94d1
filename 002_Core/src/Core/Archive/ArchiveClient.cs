/*
 * Runs one archive pass for a single configured source. ExecuteAsync makes sure the temp folder
 * exists and calls Prepare to load statistics. If that succeeds, ItemsToArchiveAsync resolves the
 * source web and chooses list, team, channel or web archiving from Source.Type, handing the work
 * to an archiver that is given this client. Most steps first check cancellation and licensing
 * through CanProceed and HaveLicensedUnits, which read the shared Handler and the statistics
 * manager. Each stage catches and logs its own exceptions, so a failure ends that stage without
 * reaching the caller.
 */
using Core.Archive.Models;
using Core.Extensions;
using Core.FileSystem;
using Core.Utilities;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Teams;
using ArchiveLogging;

namespace Core.Archive
{
    public class ArchiveClient
    {
        #region Variables

        /// <summary>
        /// A new Guid is made for each client, but only Prepare's error log uses it; every other
        /// log call passes Guid.Empty.
        /// </summary>
        internal readonly Guid sessionId;
        /// <summary>
        /// HaveLicensedUnits reads this manager's CanProceed, ExecuteAsync saves its statistics,
        /// and ReleaseResources disposes it.
        /// </summary>
        internal readonly ProductStatisticsManager statisticsManager;
        private readonly ArchiveSettings Settings;
        private readonly ArchiveSource Source;
        private readonly FileSystemHandler _fileSystemHandler;
        /// <summary>
        /// Keyed by the principal's int id; LoadUsersAndGroupsAsync replaces the whole dictionary
        /// with the site's resolved principals rather than merging into it.
        /// </summary>
        public ConcurrentDictionary<int, SPPrincipalCache> _usersAndGroupsInfo = new ConcurrentDictionary<int, SPPrincipalCache>();
        /// <summary>
        /// Maps a principal's Title to its id; a plain Dictionary, so it is not safe to fill from
        /// several threads at once.
        /// </summary>
        public Dictionary<string, int> userinfo = new Dictionary<string, int>();

        #endregion

        #region Constructors

        /// <summary>
        /// SharePoint-only client: TeamsContext and M365Context stay null, so a Team or Channel
        /// source fails when the team is looked up and the error is logged.
        /// </summary>
        public ArchiveClient(ArchiveHandler handler, SPClaimsContext context,
            ArchiveSource contentSource, ArchiveSettings settings)
        {
            this.Handler = handler;
            this.Context = context;
            this.Settings = settings;
            this.Source = contentSource;
            this.sessionId = Guid.NewGuid();
            this.statisticsManager = new ProductStatisticsManager();

            _fileSystemHandler = FileSystemHandler.CreateHandler();
        }

        /// <summary>
        /// TeamsContext stays null here, so Team and Channel sources cannot be archived with this
        /// constructor.
        /// </summary>
        public ArchiveClient(ArchiveHandler handler, M365Context m365Context,
            SPClaimsContext spContext, ArchiveSource contentSource, ArchiveSettings settings)
        {
            this.Handler = handler;
            this.Context = spContext;
            this.M365Context = m365Context;
            this.Settings = settings;
            this.Source = contentSource;
            this.sessionId = Guid.NewGuid();
            this.statisticsManager = new ProductStatisticsManager();

            _fileSystemHandler = FileSystemHandler.CreateHandler();
        }

        /// <summary>
        /// M365Context stays null with this constructor.
        /// </summary>
        public ArchiveClient(ArchiveHandler handler, TeamContext teamsContext, SPClaimsContext spContext, 
            ArchiveSource contentSource, ArchiveSettings settings)
        {
            this.Handler = handler;
            this.Context = spContext;
            this.TeamsContext = teamsContext;
            this.Settings = settings;
            this.Source = contentSource;
            this.sessionId = Guid.NewGuid();
            this.statisticsManager = new ProductStatisticsManager();

            _fileSystemHandler = FileSystemHandler.CreateHandler();

        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The order matters: the temp folder is created before any archiving, and archiving runs
        /// only when Prepare returns true. SaveStatistics still runs after a failed Prepare, as
        /// long as nothing threw.
        /// </summary>
        internal async Task ExecuteAsync()
        {
            try
            {
                if (!_fileSystemHandler.Exists(Product.TempFolder)) _fileSystemHandler.CreateDirectory(Product.TempFolder);
                if (Prepare())
                {
                    await ItemsToArchiveAsync().ConfigureAwait(false);
                }
                statisticsManager.SaveStatistics();
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient", "ExecuteAsync", ex.Message);
            }
        }

        /// <summary>
        /// Returns at once if the run is cancelled or unlicensed, and stops partway through the
        /// loop if either check changes.
        /// </summary>
        internal async Task LoadUsersAndGroupsAsync()
        {
            try
            {
                if (!CanProceed || !HaveLicensedUnits) return;
                
                // The user info list is awaited straight from the claims context; its
                // ResolvedPrincipals become the new lookup table.
                var _info = await Context.SiteUserInfoList;
                _usersAndGroupsInfo = _info.ResolvedPrincipals;


                foreach (var userGroup in _usersAndGroupsInfo)
                {
                    if (!this.CanProceed || !this.HaveLicensedUnits) break;
                    // A title that is already present is skipped, so the first id enumerated for
                    // it is kept. For two groups both titled Owners with ids 3 and 7, whichever
                    // comes first stays, and the ConcurrentDictionary does not promise an order.
                    if (this.userinfo.Where(x => x.Key == userGroup.Value.Title).Count() == 0)
                    {
                        this.userinfo.Add(userGroup.Value.Title, userGroup.Key);
                    }
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient",
                    "LoadUsersAndGroupsAsync", ex.Message);
            }
        }

        /// <summary>
        /// The web is always fetched from Source.Url, even for team and channel sources.
        /// </summary>
        private async Task ItemsToArchiveAsync()
        {
            try
            {
                SPWebCache webCache = await Context.GetWebAsync(Source.Url)
                    .ConfigureAwait(false);

                // A null or empty Type archives nothing. Matching trims the value but is
                // case-sensitive: " Team " selects team archiving, while "team" falls through to
                // the web branch.
                if (!string.IsNullOrEmpty(Source.Type))
                {
                    if (Source.Type.Trim() == "List")
                    {
                        await ArchiveListAsync(webCache, Source);
                    }
                    else
                    {
                        if(Source.Type.Trim() == "Team")
                        {
                            await ArchiveTeamAsync(webCache);
                        }
                        else if (Source.Type.Trim() == "Channel")
                        {
                            await ArchiveChannelAsync(webCache);
                        }
                        else
                        {
                            await ArchiveWebAsync(webCache);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient",
                    "ItemsToArchive", ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when LoadStatistics succeeded; its log entry is labelled PrepareAsync.
        /// </summary>
        public bool Prepare()
        {
            var componentPresence = statisticsManager.LoadStatistics();
            if (!componentPresence)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(sessionId, "ArchiveClient",
                    "PrepareAsync", "Unable to load eval restrictor component");
                return false;
            }

            return componentPresence;
        }

        /// <summary>
        /// Source.Team.ID must parse as a Guid; otherwise the FormatException is caught and logged.
        /// </summary>
        private async Task ArchiveChannelAsync(SPWebCache webCache)
        {
            try
            {
                if (!CanProceed || !HaveLicensedUnits) return;

                var TeamCache = await this.TeamsContext.GetTeamByIdAsync(new Guid(Source.Team.ID));
                var ChannelCache = await TeamCache.GetChannelByIdAsync(Source.Team.Channel.ID);

                // The team itself is archived first, and the same TeamArchive instance is then
                // passed to ChannelArchive for the one channel resolved from
                // Source.Team.Channel.ID.
                var teams = new Core.Archive.Teams.TeamArchive(this, webCache, TeamCache);
                await teams.ArchiveTeamAsync();

                await new Core.Archive.Teams.ChannelArchive(teams, ChannelCache).ArchiveChannelsAsync();

                TeamCache = null;
                ChannelCache = null;

            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient",
                    "ArchiveChannelAsync", ex.Message);
            }
        }

        /// <summary>
        /// Has no try/catch of its own, so a bad team id or a null TeamsContext throws up to the
        /// catch in ItemsToArchiveAsync.
        /// </summary>
        private async Task ArchiveTeamAsync(SPWebCache webCache)
        {
            if (!CanProceed || !HaveLicensedUnits) return;

            var TeamCache = await this.TeamsContext.GetTeamByIdAsync(new Guid(Source.Team.ID));

            await new Core.Archive.Teams.TeamArchive(this, webCache, TeamCache)
                .ArchiveTeamAsync();
        }

        #endregion

        private async Task ArchiveListAsync(SPWebCache webCache, ArchiveSource request)
        {
            try
            {
                SPListCache listCache = null;
                // Webs that support MinimalResourcePermissions resolve the list by request.Url;
                // other webs need request.ID to be a Guid string.
                if (webCache.HasSupport(SPWebCache.FeatureSupported.MinimalResourcePermissions))
                {
                    listCache = await webCache.GetListByUrlAsync(new Uri(request.Url));
                }
                else
                {
                    listCache = await webCache.GetListByIdAsync(new Guid(request.ID));
                }

                var item = new SPListArchive(this, listCache);

                // The archive work runs through the Handler's BufferedExecutionService, which is
                // shared with other work on the same handler, not through a service owned by this
                // client.
                await ArchiveService.ExecuteAsync(item);

            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient",
                    "ArchiveListAsync", ex.Message);
            }
        }

        internal async Task ArchiveWebAsync(SPWebCache webCache)
        {
            try
            {
                if (!CanProceed || !HaveLicensedUnits) return;


                var s = new WebArchive(this, webCache);
                await s.ArchiveWebAsync();
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveClient",
                    "ArchiveWebAsync", ex.Message);
            }
        }

        private async Task Execute(string archiverType, SPListCache listCache)
        {
            await Task.Delay(100);
        }

        /// <summary>
        /// Makes targetLocation and, if RepoSettings asks for it, a local-time yyyyMMdd-HHmmss
        /// subfolder under it. The path it returns is neither of these: it is
        /// Product.ArchiveTimestampFolder joined with the web id and list id. For web id A and list
        /// id B the result is ArchiveTimestampFolder\A\B.
        /// </summary>
        public string CreateFolderInTargetPath(SPListCache listCache, string targetLocation, ItemsToArchiveModel model)
        {
            string targetPath = string.Empty;
            // The stamp only goes down to the second, so calls made within the same second use the
            // same timestamp folder.
            var DateTimeStamp = DateTime.Now.ToString("yyyyMMdd-HHmmss");

            var webId = listCache.ParentWeb.ID;
            var listId = listCache.ID;

            var schemaFolders = Path.Combine(webId.ToString(), listId.ToString());

            try
            {
                if (!_fileSystemHandler.Exists(targetLocation))
                    _fileSystemHandler.CreateDirectory(targetLocation);

                var FolderCreation = string.Empty;
                if (Product.RepoSettings.CreateDateTimeStampFolder)
                {
                    FolderCreation = Path.Combine(targetLocation, DateTimeStamp);
                }
                else
                {
                    FolderCreation = targetLocation;
                }

                if (!_fileSystemHandler.Exists(FolderCreation))
                    _fileSystemHandler.CreateDirectory(FolderCreation);

                var TempTargetLocation =Path.Combine(Product.ArchiveTimestampFolder, schemaFolders);
                if (!_fileSystemHandler.Exists(TempTargetLocation))
                     _fileSystemHandler.CreateDirectory(TempTargetLocation);
                targetPath = TempTargetLocation;
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveListAsync",
                   "FolderCreation", ex.Message);
            }
            // Empty when any directory step threw, so callers must handle an empty path.
            return targetPath;
        }

        #region Properties
        /// <summary>
        /// Controls/Reflects the state of permission given by the user for the application to proceed further.
        /// </summary>
        public bool CanProceed
        {
            // Reads only the Handler's cancellation token, so the value set below does not change
            // what this returns.
            get
            {
                return !Handler.cancellation.IsCancellationRequested;
            }

            // Writes through to Handler.CanProceed and changes no state on this client.
            set
            {
                Handler.CanProceed = value;
            }
        }

        public bool HaveLicensedUnits
        {
            get
            {
                // Licensing comes from the statistics manager, not from the Handler value the
                // setter writes.
                return this.statisticsManager.CanProceed;
            }
            set
            {
                Handler.HaveLicensedUnits = value;
            }
        }

        /// <summary>
        /// This disposes the Handler's cancellation source as well as this client's statistics
        /// manager. Call it only after all work that reads CanProceed through that handler has
        /// finished.
        /// </summary>
        internal void ReleaseResources()
        {
            if (Handler.cancellation != null)
                Handler.cancellation.Dispose();
            if (this.statisticsManager != null)
                this.statisticsManager.Dispose();
        }

        /// <summary>
        /// Progress counters belong to the Handler, so every client sharing that handler updates
        /// the same counters.
        /// </summary>
        internal ExportCounters ArchiveStats { get { return Handler.archiveProgress; } }

        internal ArchiveHandler Handler { get; private set; }

        internal SPClaimsContext Context { get; private set; }

        internal TeamContext TeamsContext { get; private set; }

        internal M365Context M365Context { get; private set; }

        internal ArchiveSource ContentSource { get { return Source; } }

        internal BufferedExecutionService<SPListArchive> ArchiveService { get { return this.Handler.ListArchiveService; } }
        #endregion
    }
}
