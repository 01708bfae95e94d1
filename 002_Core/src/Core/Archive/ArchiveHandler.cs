/*
 * Runs one archive job over every content source configured for the repository. The job takes an
 * exclusive repository lock, starts a one-second UI timer and a periodic statistics-saving
 * service, then works through the sources one after another. Each source goes down a connection
 * path chosen by its type: Teams, OneDrive or personal site, Office 365 or site collections, or
 * classic SharePoint with OAuth, ADFS, cloud identity or Windows credentials. For each source an
 * ArchiveClient runs alongside a statistics calculation. After the loop the job waits for queued
 * list archives, revokes admin access granted to OneDrive sources, saves final statistics and
 * releases the locks. jobStatistics, archiveProgress, statisticsCalculator and summaryViewModel
 * are shared state, read by the UI tick and by the background save.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using ArchiveLogging;
using Core.Archive.Models;
using Core.Utilities;
using Core.ViewModel;
using Diagnostics2;
using Newtonsoft.Json;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Teams;
using PelveraTaskScheduler;
using System.Windows;
using CredentialProvider = Core.Utilities.CredentialProvider;

namespace Core.Archive
{
    /// <summary>
    /// Coordinates a single job run. Construct it on a thread where Application.Current exists,
    /// call ExecuteAsync once, and use Cancel to stop statistics work through the shared token.
    /// </summary>
    public class ArchiveHandler : IJob, IDisposable
    {
        /// <summary>
        /// Each source runs only if LoadStatistics succeeds, and its CanProceed flag also gates
        /// statistics calculation.
        /// </summary>
        private readonly ProductStatisticsManager _statisticsManager;
        private readonly ProductLicenseManager _licenseManager;

        /// <summary>
        /// UI target written once per second by OnTick through UpdateJobStats, on the dispatcher
        /// thread.
        /// </summary>
        internal readonly ArchiveSummaryPageViewModel summaryViewModel;
        /// <summary>
        /// Persisted snapshot of the job: OnUpdateStatistics fills it and TimerService saves it,
        /// about every ten seconds and once more at the end.
        /// </summary>
        internal ArchiveJobStatistics jobStatistics;
        /// <summary>
        /// Shared queue of list archives, exposed through ListArchiveService; ExecuteAsync waits
        /// for it to drain before revoking access and taking the final save.
        /// </summary>
        private readonly ArchiveItemQueue _listArchiveService;
        private readonly TimerService _timerService;
        /// <summary>
        /// Ticks every second at Render priority on the application dispatcher, so OnTick can touch
        /// the view model directly.
        /// </summary>
        internal readonly DispatcherTimer elapsedTimer;
        /// <summary>
        /// Source-side totals, which can still be filling in while the archive runs; it is created
        /// with this handler.
        /// </summary>
        internal SharePointStatisticsManager statisticsCalculator;
        /// <summary>
        /// Export-side counters. IsTeam on it switches the UI to message counts.
        /// </summary>
        internal ExportCounters archiveProgress;
        /// <summary>
        /// Elapsed time is measured from this UTC instant, so changes to the local clock offset do
        /// not shift the display.
        /// </summary>
        internal readonly DateTime startTimeUtc;
        /// <summary>
        /// Path of the repository lock from ArchiveRepository; CreateLockFile must open it
        /// exclusively or the job does not run.
        /// </summary>
        private readonly string oneRepoLockFilePath;
        /// <summary>
        /// Second lock in the timestamp settings folder. It is taken when possible but does not
        /// decide whether the job runs.
        /// </summary>
        readonly string teamPath;
        private ExclusiveLockFile lockFile;
        private Core.Utilities.ExclusiveLockFile OneLockFile;
        /// <summary>
        /// Root token for the job. Each source's statistics token is linked to it, so cancelling it
        /// also cancels running statistics work.
        /// </summary>
        internal readonly CancellationTokenSource cancellation;
        /// <summary>
        /// Set as each source starts, so TypeOfArchive reflects the source currently being
        /// processed.
        /// </summary>
        private ArchiveJobType jobType;
        /// <summary>
        /// Set only by ConnectTeamAsync, so SPScopes stays null until a Teams source has connected.
        /// </summary>
        private string[] spScopes;
        
        /// <summary>
        /// In evaluation mode it holds the site ID of the first connected source, and later sources
        /// with another site ID are skipped.
        /// </summary>
        public List<Guid> SiteIdCollection = new List<Guid>();

        /// <summary>
        /// When false, statistics calculation returns at once; the archive itself still runs.
        /// </summary>
        public bool CanProceed { get; set; } = true;
        public bool HaveLicensedUnits { get; set; } = true;

        /// <summary>
        /// Token cache files under the repository's Settings folder, one per connection path:
        /// Teams, OneDrive or personal site, and Office 365 or site collections.
        /// </summary>
        private readonly string TeamCache = Path.Combine(Product.CommonArchiveRepositoryFolderPath, Product.RepoSettings.Name, "Settings", "Team_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
        private readonly string OneDriveCache = Path.Combine(Product.CommonArchiveRepositoryFolderPath, Product.RepoSettings.Name, "Settings", "OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
        private readonly string online = Path.Combine(Product.CommonArchiveRepositoryFolderPath, Product.RepoSettings.Name, "Settings", "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");

        /// <summary>
        /// startTimeUtc is captured first, so elapsed time counts from construction rather than
        /// from ExecuteAsync. If ExecuteAsync starts 5 seconds later, the first tick already shows
        /// 00:00:05. The services receive this handler, so every field they read must be set before
        /// they run.
        /// </summary>
        public ArchiveHandler(ArchiveSummaryPageViewModel summaryViewModel)
        {
            startTimeUtc = DateTime.UtcNow;
            this.summaryViewModel = summaryViewModel;
            _statisticsManager = new ProductStatisticsManager();
            _licenseManager = new ProductLicenseManager();
            jobStatistics = new ArchiveJobStatistics();
            // StartTime is a local-time string for the saved statistics, while the on-screen
            // elapsed time uses startTimeUtc.
            jobStatistics.StartTime = DateTime.Now.ToString();
            cancellation = new CancellationTokenSource();
            statisticsCalculator = new SharePointStatisticsManager(this);
            archiveProgress = new ExportCounters();
            _timerService = new TimerService(this);
            _listArchiveService = new ArchiveItemQueue(this);
            // Needs Application.Current to be non-null; a handler built without a running WPF
            // application fails here.
            elapsedTimer = new DispatcherTimer(new TimeSpan(0, 0, 1), DispatcherPriority.Render, OnTick, Application.Current.Dispatcher);
            var repo = new ArchiveRepository(Product.RepoSettings.Name);
            this.oneRepoLockFilePath = repo.RepoLockFilePath;
            this.teamPath = Product.ArchiveTimestampSettingsFolder + "\\Detail~1.lock";
        }
        /// <summary>
        /// Copies source totals and export counters into jobStatistics just before TimerService
        /// saves it. A failed copy marks both sections faulted instead of throwing into the save.
        /// </summary>
        private void OnUpdateStatistics()
        {
            try
            {
                jobStatistics.Errors = archiveProgress.TotalErrors;
                jobStatistics.Warnings = "0";
                jobStatistics.SPSourceStatistics.TotalSites = statisticsCalculator.TotalSites;
                jobStatistics.SPSourceStatistics.TotalLibraryItemsCount = statisticsCalculator.TotalLibraryItemsCount;
                jobStatistics.SPSourceStatistics.TotalListItemsCount = statisticsCalculator.TotalListItemsCount;
                jobStatistics.SPSourceStatistics.TotalLibraries = statisticsCalculator.TotalLibraries;
                jobStatistics.SPSourceStatistics.TotalLists = statisticsCalculator.TotalLists;
                jobStatistics.SPSourceStatistics.TotalSize = statisticsCalculator.TotalSize;
                jobStatistics.SPSourceStatistics.TotalListItemAttachmentFiles = statisticsCalculator.TotalListItemAttachmentFiles;
                jobStatistics.SPSourceStatistics.TotalLibraryFiles = statisticsCalculator.TotalLibraryFiles;
                jobStatistics.SPSourceStatistics.TotalLibraryFolders = statisticsCalculator.TotalLibraryFolders;
                jobStatistics.SPSourceStatistics.TotalListFolders = statisticsCalculator.TotalListFolders;
                jobStatistics.SPSourceStatistics.TotalLibraryFileVersions = statisticsCalculator.TotalLibraryFileVersions;
                jobStatistics.SPSourceStatistics.TotalFiles = statisticsCalculator.TotalFiles;
                jobStatistics.SPSourceStatistics.TotalTeams = statisticsCalculator.TotalTeamsCount;
                jobStatistics.SPSourceStatistics.TotalChannels = statisticsCalculator.TotalChannelsCount;
                jobStatistics.SPSourceStatistics.TotalMessages = statisticsCalculator.TotalMessageCount;
                // Source state is set to Completed on each successful copy, even while calculation
                // is still running; the export-side state is not set here.
                jobStatistics.SPSourceStatistics.CurrentState = State.Completed;
                jobStatistics.ArchiveStatistics.TotalSitesExported = archiveProgress.TotalSitesExported;
                jobStatistics.ArchiveStatistics.TotalLibraryItemsExported = archiveProgress.TotalLibraryItemsExported;
                jobStatistics.ArchiveStatistics.TotalListItemsExported = archiveProgress.TotalListItemsExported;
                jobStatistics.ArchiveStatistics.TotalLibrariesExported = archiveProgress.TotalLibrariesExported;
                jobStatistics.ArchiveStatistics.TotalListsExported = archiveProgress.TotalListsExported;
                jobStatistics.ArchiveStatistics.TotalSizeArchivedInKB = archiveProgress.TotalSizeArchivedInKB;
                jobStatistics.ArchiveStatistics.TotalListAttachmentFilesExported = archiveProgress.TotalListAttachmentFilesExported;
                jobStatistics.ArchiveStatistics.TotalLibraryFilesExported = archiveProgress.TotalLibraryFilesExported;
                jobStatistics.ArchiveStatistics.TotalListFoldersExported = archiveProgress.TotalListFoldersExported;
                jobStatistics.ArchiveStatistics.TotalLibraryFileVersionsExported = archiveProgress.TotalLibraryFileVersionsExported;
                jobStatistics.ArchiveStatistics.TotalLibraryFoldersExported = archiveProgress.TotalLibraryFoldersExported;
                jobStatistics.ArchiveStatistics.TotalTeamsExported = archiveProgress.TotalTeamsExported;
                jobStatistics.ArchiveStatistics.TotalChannelsExported = archiveProgress.TotalChannelsExported;
                jobStatistics.ArchiveStatistics.TotalMessagesExported = archiveProgress.TotalMessageExported;
            }
            catch (Exception ex)
            {
                jobStatistics.SPSourceStatistics.CurrentState = State.faulted;
                jobStatistics.ArchiveStatistics.CurrentState = State.faulted;
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "OnUpdateStatistics", ex.Message);
            }
        }

        //Process Archive Work
        public async Task ExecuteAsync()
        {
            try
            {
                // Without the lock no timers start and the job returns, though the finally block
                // still runs.
                if (!CreateLockFile())
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "ExecuteAsync", "Unable to create lock file. Hence, the archive process is terminated.");
                    return;
                }
                elapsedTimer.Start();
                // The first statistics save comes 30 seconds later, then one every 10 seconds
                // until Shutdown.
                _timerService.Start();
                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ArchiveHandler", "ExecuteAsync", Product.UseNativeFileSystemApi ? "Activated Native FileSystem Handler" : "Activated Managed FileSystem Handler");

                // Sources run one at a time, each in its own try, so a failing source is logged
                // and the loop moves on to the next.
                foreach (var source in Product.RepoSettings.ContentSources)
                {
                    try
                    {
                        // Teams, OneDrive and personal sites, and Office 365 and site collections
                        // each use their own connection method and token cache, then skip the
                        // classic path below.
                        if (source.TypeOfArchive == ArchiveJobType.Teams)
                        {
                            await ConnectTeamAsync(source);
                            continue;
                        }

                        if (source.TypeOfArchive == ArchiveJobType.OneDrive ||
                            source.TypeOfArchive == ArchiveJobType.PersonalSite)
                        {
                            await ConnectSharePointAsync(source, OneDriveCache,true);
                            continue;
                        }

                        if (source.TypeOfArchive == ArchiveJobType.Office365 ||
                            source.TypeOfArchive == ArchiveJobType.SiteCollections)
                        {
                            await ConnectSharePointAsync(source, online, false);
                            continue;
                        }

                        // Classic SharePoint path: authenticate by profile mode, build an
                        // SPClaimsContext, check it, then archive.
                        jobType = source.TypeOfArchive;
                        archiveProgress.statusMessage = "Connecting to SharePoint...";
                        ICredentials credentials = null;
                        System.Net.CookieContainer cookies = null;
                        // OAuth gets cookies interactively. Where a scheduled task exists,
                        // prompting depends only on whether the process is interactive; otherwise
                        // ExecutionWithErrorDialog also requires that no such task exists.
                        if (source.Profile.AuthenticationMode == SPAuthenticationMode.OAuth &&
                            IsScheduleRun)
                            cookies = await SPClaimsContext.GetCookiesAsync(source.Url, Environment.UserInteractive);
                        else if (source.Profile.AuthenticationMode == SPAuthenticationMode.OAuth)
                            cookies = await SPClaimsContext.GetCookiesAsync(source.Url, ExecutionWithErrorDialog());
                        else
                        {
                            // ADFS turns the stored profile credentials into a single cookie,
                            // wrapped in a new container.
                            if (source.Profile.AuthenticationMode == SPAuthenticationMode.ADFS)
                            {
                                credentials = CredentialProvider.GetCredentials(source.Profile.Name);
                                Cookie cookie = SPClaimsContext.GetCookie(source.Url,
                                    source.Profile.AuthenticationMode, credentials);
                                cookies = new System.Net.CookieContainer();
                                cookies.Add(cookie);
                            }
                            else if (source.Profile.AuthenticationMode == SPAuthenticationMode.CloudIdentity)
                            {
                                credentials = CredentialProvider.GetCredentials(source.Profile.Name);
                                NetworkCredential nc = (NetworkCredential)credentials;
                                cookies = new MsOnlineClaimsHelper(source.Url,nc.UserName, nc.Password).CookieContainer;
                                if (!string.IsNullOrEmpty(nc.UserName))
                                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Commence", "CloudIdentity", nc.UserName);
                            }
                            else
                            {
                                credentials = CredentialProvider.GetCredentials(source.Profile.Name);
                                NetworkCredential nc = (NetworkCredential)credentials;
                                if (!string.IsNullOrEmpty(nc.UserName))
                                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Commence", "Windows", nc.UserName);
                            }
                        }
                        // A source with neither cookies nor credentials is skipped without
                        // logging.
                        if (cookies == null && credentials == null && source.TypeOfArchive != ArchiveJobType.OneDrive &&
                            source.TypeOfArchive != ArchiveJobType.PersonalSite)
                            continue;
                        // Cookies take precedence; only the Windows path reaches
                        // CreateContextAsync with credentials.
                        SPClaimsContext context = null;
                        if (cookies != null)
                        {
                            context = await SPClaimsContext.CreateContextAsync(source.Url, source.Profile.AuthenticationMode, cookies);
                        }
                        else
                        {
                            context = await SPClaimsContext.CreateContextAsync(source.Url, source.Profile.AuthenticationMode, credentials);
                        }
                        archiveProgress.statusMessage = "Connected successfully...";
                        // Evaluation builds are held to one site. The first source seeds the list,
                        // for example [A]; a later source on site B makes Any true, so its context
                        // is disposed and it is skipped.
                        if (Product.EvalType == EvalTypes.Eval)
                        {
                            if (SiteIdCollection.Count() == 0)
                                SiteIdCollection.Add(context.Site.ID);
                            if (SiteIdCollection.Any(c => c != context.Site.ID))
                            {
                                ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler",
                                    "ExecuteAsync", "Site ID Not Matched With the Previous site");
                                context.Dispose();
                                continue;
                            }
                        }
                        // Archiving needs site collection admin rights, so a non-admin source is
                        // skipped and the reason is shown in the status message.
                        if (!context.IsSiteAdmin)
                        {
                            ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "ExecuteAsync", "The specified user is not a site collection administrator");
                            archiveProgress.statusMessage = "The specified user is not a site collection administrator.";
                            context.Dispose();
                            continue;
                        }
                        // A failure here returns from ExecuteAsync entirely. The remaining
                        // sources, the queue wait, access revocation and the final save are all
                        // skipped, and only the finally block runs.
                        if (!_statisticsManager.LoadStatistics())
                        {
                            ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "ExecuteAsync", "Unable to load eval restrictor component");
                            return;
                        }
                       
                        // Statistics for this source start without being awaited, so they run
                        // alongside the archive below.
                        var statsCancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellation.Token);
                        var task = CalculateSourceStatisticsAsync(context, source, statsCancellation.Token);
                        var client = new ArchiveClient(this, context, source, Product.RepoSettings);
                        await client.ExecuteAsync().ConfigureAwait(false);
                        // If the archive finishes while statistics calculation is still running,
                        // this source's statistics token is cancelled and the task awaited so it
                        // ends before the next source starts. The shared token stays untouched,
                        // so later sources are not affected.
                        if (task.Status != TaskStatus.Faulted && task.Status != TaskStatus.RanToCompletion)
                        {
                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Archivehandler", "ExecuteAsync", "Archive operation is complete, but statistis calculation is still running. Hence, statistics calculator is cancelled for the sake of performance");
                            statsCancellation.Cancel();
                            await task;
                        }
                        // Disposed only after any cancelled statistics task has been awaited.
                        statsCancellation.Dispose();
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "ExecuteAsync", source.Title, source.Url, ex.Message);
                    }
                }
                // Queued list archives finish before admin access is revoked and before the final
                // save, so the final counts include them.
                await _listArchiveService.WhenAllCompleted();
                await RevokeAccessAsync();
                // The periodic timer is stopped first, so only the explicit post below produces
                // the last save.
                _timerService.Shutdown();                
                // EndTime and ElapsedTime are set before the final post, so the last saved
                // snapshot contains them.
                jobStatistics.EndTime = DateTime.Now.ToString();
                jobStatistics.ElapsedTime = summaryViewModel.ElapsedTime;
                // Posts one last update and then waits until it has been saved.
                await _timerService.ExecuteAsync(0L);
                await _timerService.WhenAllCompleted();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "ExecuteAsync", ex.Message);
            }
            finally
            {
                // Runs on every exit path, including the early returns, so lock release and timer
                // stop happen whichever way the job ends.
                DeleteLockFile();
                elapsedTimer.Stop();
            }
        }
        #region Admin Access

        /// <summary>
        /// Grants site-collection admin on personalUrl through the tenant admin site, using the
        /// OneDrive token cache and full-control scopes. Errors are logged and not rethrown, so the
        /// archive still proceeds if the grant fails.
        /// </summary>
        private async Task SetAdminAccess(string adminUrl, string  personalUrl)
        {
            try
            {
                var scopes = GetFullcontrolScope(adminUrl);
                string erromes = string.Empty;
                using (var adminContext = await ClientApplicationContext
                    .Create("00000000-0000-0000-0000-000000000000", OneDriveCache)
                    .CreateSharePointContextAsync(adminUrl, scopes))
                {
                    await adminContext.Web.MountAsync();
                    // GrantSiteAdminAccess reports failure through its return value and puts the
                    // message in erromes.
                    if (!adminContext.Site.GrantSiteAdminAccess(personalUrl, ref erromes))
                        ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "GetAdminAccess", erromes);
                }
            }catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "GetAdminAccess", ex.Message);
            }
        }
        private string[] GetFullcontrolScope(string url)
        {
            Uri uribuilder = new Uri(url);
            string Authorityurl = uribuilder.GetLeftPart(UriPartial.Authority) + "//allsites.fullcontrol";
            return new string[] { Authorityurl };
        }
        #endregion Admin Access
        #region Revoke Access
        /// <summary>
        /// Removes admin rights from OneDrive sources, the only type SetAdminAccess grants them to;
        /// personal-site sources are not revoked. One try wraps the whole loop, so an exception
        /// stops revocation for the sources after it.
        /// </summary>
        private async Task RevokeAccessAsync()
        {
            try
            {
                foreach (var source in Product.RepoSettings.ContentSources)
                {
                    if ((source.TypeOfArchive == ArchiveJobType.OneDrive))
                    {
                        var clientContext = ClientApplicationContext
                            .Create("00000000-0000-0000-0000-000000000000", OneDriveCache);
                        // The admin URL comes from a fresh M365 context built with the OneDrive
                        // scopes and the OneDrive cache.
                        var context1 = await clientContext.CreateM365ContextAsync(Product.OneDriveScopes, true);
                        var scopes = GetFullcontrolScope(context1.AdminUrl);
                        var adminContext = await clientContext
                            .CreateSharePointContextAsync(context1.AdminUrl, scopes);
                        await adminContext.Web.MountAsync();
                        var erromes = string.Empty;
                        if (!adminContext.Site.RevokeSiteAdminAccess(source.Url, ref erromes))
                            ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "RevokeSiteAdminAccessAsync", erromes);
                    }
                }
            }catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "RevokeSiteAdminAccessAsync", ex.Message);
            }
        }
        #endregion
        #region Connecting Providers
        /// <summary>
        /// Connects an M365 source. filePath selects the token cache and isOneDrive is passed to
        /// the M365 context. For OneDrive sources admin access is granted before the content
        /// context is created. Exceptions are logged, so ExecuteAsync continues with the next
        /// source.
        /// </summary>
        private async Task ConnectSharePointAsync(ArchiveSource contentSource, string filePath, bool isOneDrive)
        {
            try
            {
                jobType = contentSource.TypeOfArchive;
                var clientContext = ClientApplicationContext.Create("00000000-0000-0000-0000-000000000000", filePath);
                var context1 = await clientContext.CreateM365ContextAsync(Product.OnlineScopes, isOneDrive);
                GetFullcontrolScope(contentSource.Url);
                if (contentSource.TypeOfArchive == ArchiveJobType.OneDrive)
                {
                    // The grant must come before the full-control context is opened on the
                    // OneDrive URL.
                    await SetAdminAccess(context1.AdminUrl, contentSource.Url);
                }
                // Static, so it is shared across the process and replaced by each later M365
                // source.
                SPClaimsContext.CurrentM365Context = context1;
                
                SPClaimsContext context = null;
                context = await clientContext.CreateSharePointContextWithFullControlAsync(contentSource.Url);
                // The same single-site evaluation check as the classic path; return ends only this
                // source.
                if (Product.EvalType == EvalTypes.Eval)
                {
                    if (SiteIdCollection.Count() == 0)
                        SiteIdCollection.Add(context.Site.ID);
                    if (SiteIdCollection.Any(c => c != context.Site.ID))
                    {
                        ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "ExecuteAsync", "Site ID Not Matched With the Previous site");
                        context.Dispose();
                        return;
                    }
                }
                // Unlike the classic path, this return skips only this source, and the loop in
                // ExecuteAsync continues.
                if (!_statisticsManager.LoadStatistics())
                {
                    ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "ConnectSharePointAsync", "Unable to load eval restrictor component");
                    return;
                }
                var statsCancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellation.Token);
                var task = CalculateSourceStatisticsAsync(context, contentSource, statsCancellation.Token);
                // This client receives both the M365 context and the SharePoint context.
                var client = new ArchiveClient(this, context1, context, contentSource, Product.RepoSettings);
                await client.ExecuteAsync().ConfigureAwait(false);
                if (task.Status != TaskStatus.Faulted && task.Status != TaskStatus.RanToCompletion)
                {
                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Archivehandler", "ConnectSharePointAsync", "Archive operation is complete, but statistis calculation is still running. Hence, statistics calculator is cancelled for the sake of performance");
                    statsCancellation.Cancel();
                    await task;
                }
                statsCancellation.Dispose();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "ConnectSharePointAsync", ex.Message);
            }
        }
        /// <summary>
        /// Connects a Teams source through the Teams token cache, then opens full-control
        /// SharePoint access on the tenant root site. archiveProgress.IsTeam stays true for the
        /// rest of the job, which switches the UI item counters to messages.
        /// </summary>
        private async Task ConnectTeamAsync(ArchiveSource contentSource)
        {
            try
            {
                jobType = contentSource.TypeOfArchive;
                archiveProgress.IsTeam = true;
                var clientContext = ClientApplicationContext.Create("00000000-0000-0000-0000-000000000000", TeamCache);
                var tcc = await clientContext.CreateTeamContextAsync(Product.TeamScopes);
                // Stored so that other code can read the root-site scopes through SPScopes.
                spScopes = GetFullcontrolScope(tcc.RootSiteUrl);
                SPClaimsContext context = null;
                context = await clientContext.CreateSharePointContextAsync(tcc.RootSiteUrl, spScopes);
                // The web is mounted before the context is handed to statistics and to the client.
                await context.Web.MountAsync();
                if (!_statisticsManager.LoadStatistics())
                {
                    ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "Archivehandler", "ExecuteAsync", "Unable to load eval restrictor component");
                    return;
                }
                var statsCancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellation.Token);
                var task = CalculateTeamStatisticsAsync(context, tcc, contentSource, statsCancellation.Token);
                var client = new ArchiveClient(this, tcc, context, contentSource, Product.RepoSettings);
                await client.ExecuteAsync().ConfigureAwait(false);
                if (task.Status != TaskStatus.Faulted && task.Status != TaskStatus.RanToCompletion)
                {
                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "Archivehandler", "ConnectTeamAsync", "Archive operation is complete, but statistis calculation is still running. Hence, statistics calculator is cancelled for the sake of performance");
                    statsCancellation.Cancel();
                    await task;
                }
                statsCancellation.Dispose();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "ConnectTeamAsync", ex.Message);
            }
        }
        /// <summary>
        /// Exceptions, including cancellation from the linked token, are logged here, so the
        /// returned task ends as RanToCompletion and awaiting it after Cancel does not throw.
        /// </summary>
        private async Task CalculateSourceStatisticsAsync(SPClaimsContext context, ArchiveSource source, CancellationToken token)
        {
            try
            {
                if (!CanProceed || !_statisticsManager.CanProceed)
                    return;
                var request = StatisticsRequest.Create(context, source);
                await statisticsCalculator.PostRequestAsync(request, token);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveClient", "CalculateStatisticsAsync", ex.Message);
            }
        }
        /// <summary>
        /// There is no try block, so an exception or cancellation ends the returned task as faulted
        /// or cancelled, and awaiting it in ConnectTeamAsync rethrows into that method's catch.
        /// </summary>
        private async Task CalculateTeamStatisticsAsync(SPClaimsContext context, TeamContext tc, ArchiveSource source, CancellationToken token)
        {
            if (!CanProceed || !_statisticsManager.CanProceed)
                return;
            var request = StatisticsRequest.Create(context, tc, source);
            await statisticsCalculator.PostRequestAsync(request, token);
        }
        #endregion Connecting Providers
        #region Statistics
        /// <summary>
        /// Runs on every tick. In Teams mode the library-item fields show message counts; for
        /// example, 120 messages make TotalLibraryItemsCount 120. Errors are logged so the timer
        /// keeps running.
        /// </summary>
        private void UpdateJobStats()
        {
            try
            {
                summaryViewModel.IsTeam = archiveProgress.IsTeam;
                if (summaryViewModel.IsTeam)
                {
                    summaryViewModel.TotalLibraryItemsCount = statisticsCalculator.TotalMessageCount;
                }
                else
                {
                    summaryViewModel.TotalLibraryItemsCount = statisticsCalculator.TotalLibraryItemsCount;
                }
                summaryViewModel.TotalSitesCount = statisticsCalculator.TotalSites;
                summaryViewModel.TotalListItemsCount = statisticsCalculator.TotalListItemsCount;
                summaryViewModel.TotalLibrariesCount = statisticsCalculator.TotalLibraries;
                summaryViewModel.TotalFilesCountForLibrary = statisticsCalculator.TotalLibraryFiles;
                summaryViewModel.TotalFoldersCountForLibrary = statisticsCalculator.TotalLibraryFolders;
                summaryViewModel.TotalFoldersCountForList = statisticsCalculator.TotalListFolders;
                summaryViewModel.TotalTeamsCount = statisticsCalculator.TotalTeamsCount;
                summaryViewModel.TotalChannelsCount = statisticsCalculator.TotalChannelsCount;
                summaryViewModel.TotalMessageCount = statisticsCalculator.TotalMessageCount;
                summaryViewModel.TotalListsCount = statisticsCalculator.TotalLists;
                summaryViewModel.TotalSize = statisticsCalculator.TotalSize;
                summaryViewModel.TotalLibraryFileVersions = statisticsCalculator.TotalLibraryFileVersions;
                summaryViewModel.TotalAttachmentFilesCount = statisticsCalculator.TotalListItemAttachmentFiles;
                if (summaryViewModel.IsTeam)
                {
                    summaryViewModel.TotalLibraryItemsExported = archiveProgress.TotalMessageExported;
                }
                else
                {
                    summaryViewModel.TotalLibraryItemsExported = archiveProgress.TotalLibraryItemsExported;
                }
                summaryViewModel.StatusText = archiveProgress.StatusText;
                summaryViewModel.TotalSitesExported = archiveProgress.TotalSitesExported;
                summaryViewModel.TotalLibrariesExported = archiveProgress.TotalLibrariesExported;
                summaryViewModel.TotalListsExported = archiveProgress.TotalListsExported;
                summaryViewModel.TotalListItemsExported = archiveProgress.TotalListItemsExported;
                summaryViewModel.TotalFoldersExportedForList = archiveProgress.TotalListFoldersExported;
                summaryViewModel.TotalFoldersExportedForLibrary = archiveProgress.TotalLibraryFoldersExported;
                summaryViewModel.TotalFilesExportedforLibrary = archiveProgress.TotalLibraryFilesExported;
                summaryViewModel.TotalLibraryFileVersionsExported = archiveProgress.TotalLibraryFileVersionsExported;
                summaryViewModel.TotalAttachmentFilesExported = archiveProgress.TotalListAttachmentFilesExported;
                summaryViewModel.TotalSizeExported = archiveProgress.TotalSizeArchivedInKB;
                summaryViewModel.TotalTeamsExportedCount = archiveProgress.TotalTeamsExported;
                summaryViewModel.TotalChannelsExportedCount = archiveProgress.TotalChannelsExported;
                summaryViewModel.TotalMessageExportedCount = archiveProgress.TotalMessageExported;
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveHandler", "UpdateJobStats", ex.Message); }
        }
        #endregion Statistics

        #region Other
        /// <summary>
        /// Cancels the root token, and with it every statistics token linked from it.
        /// </summary>
        public void Cancel()
        {
            cancellation.Cancel();
        }
        public void Dispose()
        {
        }
        #endregion Other 
        /// <summary>
        /// Exposes the queue as its base type so other code can post list archives into this job's
        /// shared queue.
        /// </summary>
        internal BufferedExecutionService<SPListArchive> ListArchiveService { get => _listArchiveService; }
        internal ArchiveJobType TypeOfArchive { get => jobType; }
        /// <summary>
        /// Null until a Teams source has connected.
        /// </summary>
        public string[] SPScopes { get => spScopes; }
        public string TeamCacheFilePath
        {
            get { return TeamCache; }
        }
        public string OneDriveCacheFilePath
        {
            get { return OneDriveCache; }
        }
        /// <summary>
        /// Formats elapsed time as hours:minutes:seconds, adding a days part once a day has passed.
        /// 3725 seconds show as "01:02:05"; 1 day, 2 h, 3 min and 4 s show as "01.02:03:04". It
        /// then refreshes the UI counters.
        /// </summary>
        private void OnTick(Object sender, EventArgs e)
        {
            try
            {
                TimeSpan timeSince = DateTime.UtcNow - startTimeUtc;
                if (timeSince.Days == 0)
                {
                    summaryViewModel.ElapsedTime = string.Format("{0:00}:{1:00}:{2:00}",
                        timeSince.Hours, timeSince.Minutes, timeSince.Seconds);
                }
                else
                {
                    summaryViewModel.ElapsedTime = string.Format("{0:00}.{1:00}:{2:00}:{3:00}", timeSince.Days,
                        timeSince.Hours, timeSince.Minutes, timeSince.Seconds);
                }
                UpdateJobStats();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteLine(Guid.Empty, "DispatcherTimer", "delegate", ex.Message);
            }
        }
        #region Non-Public methods
        /// <summary>
        /// Opens the repository lock exclusively and writes the repository name and UTC time into
        /// it. The timestamp lock is then tried and written if it opens, but the result depends
        /// only on the repository lock. Returns false if the lock cannot be opened or an exception
        /// occurs.
        /// </summary>
        private bool CreateLockFile()
        {
            try
            {
                this.lockFile = new ExclusiveLockFile(this.oneRepoLockFilePath);
                if (this.lockFile.OpenExclusive())
                {
                    this.lockFile.WriteText(string.Format("{0}\n{1}", Product.RepoSettings.Name, DateTime.UtcNow));
                    this.OneLockFile = new ExclusiveLockFile(this.teamPath);
                    if (this.OneLockFile.OpenExclusive())
                    {
                        this.OneLockFile.WriteText(string.Format("{0}\n{1}", Product.TimeStamp, DateTime.UtcNow));
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger()?.WriteError(Guid.Empty, "ArchiveRepository", "CreateLockFile",  oneRepoLockFilePath, ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Handles are disposed before the files are deleted, so neither file is still held open
        /// when it is removed. An exception at any step is logged and stops the steps after it.
        /// </summary>
        private void DeleteLockFile()
        {
            try
            {
                OneLockFile.Dispose();
                lockFile.Dispose();
                File.Delete(teamPath);
                File.Delete(oneRepoLockFilePath);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger()?.WriteError(Guid.Empty, "ArchiveRepository", "CloseLockFile",  oneRepoLockFilePath, teamPath, ex.Message);
            }
        }
        /// <summary>
        /// Queried fresh on each access: true when a scheduled task named after the repository
        /// exists.
        /// </summary>
        private static bool IsScheduleRun => new ScheduleTaskSettings().IsTaskExists(Product.RepoSettings.Name);

        /// <summary>
        /// Error dialogs are allowed only for an interactive process with no such scheduled task.
        /// </summary>
        private static bool ExecutionWithErrorDialog() => Environment.UserInteractive && !IsScheduleRun;
		#endregion Non-Public methods
        /// <summary>
        /// Processes SPListArchive items in the background. The processor count is passed twice
        /// along with 32, so with 8 cores the base receives 8, 8 and 32.
        /// </summary>
        private sealed class ArchiveItemQueue : BufferedExecutionService<SPListArchive>
        {
            private readonly ArchiveHandler _boss;

            internal ArchiveItemQueue(ArchiveHandler boss)
                : base("CommonListArchiveService", Environment.ProcessorCount, Environment.ProcessorCount, 32)
            {
                _boss = boss;
            }

            /// <summary>
            /// Each item waits while SharePoint throttling is in effect, then runs its own archive.
            /// </summary>
            protected override Task OnBufferedExecution(SPListArchive data)
            {
                SPClaimsContext.WaitIfThrottled();
                return data.ArchiveAsync();
            }
        }

        /// <summary>
        /// The options limit it to one buffered item and one running at a time, so statistics saves
        /// never overlap.
        /// </summary>
        private sealed class TimerService : BufferedExecutionService<long>
        {
            private Timer _timer;
            private readonly ArchiveHandler _boss;

            internal TimerService(ArchiveHandler boss)
                : base("TimerService",new System.Threading.Tasks.Dataflow.DataflowBlockOptions(),new System.Threading.Tasks.Dataflow.ExecutionDataflowBlockOptions{BoundedCapacity = 1,MaxDegreeOfParallelism = 1})
            {
                _boss = boss;
                // Created disabled (due time and period of -1); Start arms it. Each firing posts
                // 0L, which triggers a statistics save.
                this._timer = new Timer(async state => await ExecuteAsync(0L), null, -1, -1);
            }

            #region Non-Public methods
            public void Start()
            {
                // Fires first after 30 seconds and then every 10, so saves happen at 30 s, 40 s,
                // 50 s and so on.
                this._timer.Change(TimeSpan.FromSeconds(30.0), TimeSpan.FromSeconds(10.0));
            }

            /// <summary>
            /// The copy must come before the save, or the file would hold the previous snapshot.
            /// </summary>
            protected override Task OnBufferedExecution(long data)
            {
                _boss.OnUpdateStatistics();
                return _boss.jobStatistics.SaveAsync();
            }
            #endregion Non-Public methods
            /// <summary>
            /// Stops and then disposes the timer. _timer is null afterwards, so Start must not be
            /// called after Shutdown.
            /// </summary>
            public void Shutdown()
            {
                this._timer.Change(-1, -1);
                this._timer.Dispose();
                this._timer = null;
            }
        }
    }
}
