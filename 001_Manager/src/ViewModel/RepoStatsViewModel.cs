/*
 * Gathers summary figures for one archive repository and exposes them as properties that raise
 * change notifications for display. LoadStatsAsync reads the repository settings to count content
 * sources, webs, lists and list items. It then awaits the snap collection for the snap count and
 * the newest snap time, checks the repository lock to set the status text, and builds a folder
 * path under the common archive folder. Size on disk is summed on a separate thread-pool task, so
 * that figure can arrive after LoadStatsAsync has returned. ReloadCommand clears the figures, asks
 * the repository to reload and loads again, and GoToFileShareCommand opens the built folder.
 */
namespace Manager.ViewModel
{
    #region Namespaces

    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using Core.Archive;
    using Core.Archive.Models;
    using static Core.Product;

    #endregion Namespaces

    public sealed class RepoStatsViewModel : ActionItemViewModel
    {
        #region Member Variables

        private long totalItemsAdded;
        private long totalWebs;
        private long totalLists;
        private long totalListItems;
        private long totalSizeOnDisk;
        private long totalSnaps;
        private string repoName = string.Empty;
        /// <summary>
        /// Starts as "Idle", the same text LoadStatsAsync sets when the repository is not locked.
        /// </summary>
        private string status = "Idle";
        private bool isLocked = false;
        private bool isScheduled = false;
        private string targetUrl = string.Empty;
        private DateTime nextSnapTime = DateTime.MinValue;
        /// <summary>
        /// DateTime.MinValue stands for no snap yet, and LoadStatsAsync falls back to it when the
        /// repository has no snaps.
        /// </summary>
        private DateTime lastSnapTime = DateTime.MinValue;
        /// <summary>
        /// Every figure is read from this repository, which is supplied once at construction.
        /// </summary>
        private readonly ArchiveRepository _archiveRepository;
        /// <summary>
        /// Both command fields are created on first access of their property and reused after that.
        /// </summary>
        private Core.ViewModel.RelayCommand reloadCommand;
        private Core.ViewModel.RelayCommand linkToFSCommand;

        #endregion Member Variables

        #region Constructor

        public RepoStatsViewModel(ArchiveRepository repo) : base("Stats")
        {
            _archiveRepository = repo;
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// ArchiveName is set and the totals are cleared before anything that can fail. Any
        /// exception is logged and swallowed, so the figures set before the failure stay visible.
        /// </summary>
        public async Task LoadStatsAsync()
        {
            try
            {
                var settings = this._archiveRepository.ArchiveSettings;
                this.ArchiveName = settings.Name;
                // The loop below adds onto the current totals, so without this reset a second load
                // would double every count.
                this.ResetStats();

                // Each source counts once in TotalItemsAdded and once as itself, then adds the
                // totals from its own stats. Example: a "List" source with stats 0 webs, 0 lists
                // and 120 items gives TotalItemsAdded 1, TotalLists 1 and TotalListItems 120. A
                // web source with 3 webs, 5 lists and 400 items adds 4 webs, 5 lists and 400
                // items.
                foreach (var source in settings.ContentSources)
                {
                    this.TotalItemsAdded++;

                    // The comparison is exact and case-sensitive, so any other Type value,
                    // including null, is counted as a web.
                    if (source.Type == "List")
                        this.TotalLists++;
                    else
                        this.TotalWebs++;

                    this.TotalWebs += source.Stats.TotalWebs;
                    this.TotalLists += source.Stats.TotalLists;
                    this.TotalListItems += source.Stats.TotalItems;
                }

                var snaps = await this._archiveRepository.Snaps;
                this.TotalSnaps = snaps.Count;
                // Sorting ascending by SnapTime puts the newest snap last. An empty collection
                // yields null, which falls back to DateTime.MinValue.
                this.LastSnapRunOn = snaps.OrderBy(s => s.SnapTime).LastOrDefault()?.SnapTime ?? DateTime.MinValue;

                // The lock is sampled once here, so Status does not change until the next load.
                this.IsLocked = this._archiveRepository.IsLocked();
                this.Status = this.IsLocked ? "Archiving..." : "Idle";

                // Example: a common folder "D:\Archives" and the name "Sales" give
                // "D:\Archives\Sales".
                this.TargetUrl = Path.Combine(GeneralSettings.CommonArchiveFolderPath, this.ArchiveName);

                // The task is not awaited, so the caller does not wait for the size.
                // TotalSizeOnDisk is set whenever the task finishes, on the thread it finishes on.
                _ = Task.Run(this.CalculateRepoSizeOnDiskAsync);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RepoStatsViewModel", "LoadStatsAsync", ex.Message);
            }
        }

        /// <summary>
        /// Clears the numeric figures and the last snap time. ArchiveName, Status, IsLocked and
        /// TargetUrl are left for LoadStatsAsync to overwrite.
        /// </summary>
        private void ResetStats()
        {
            this.TotalItemsAdded = 0;
            this.TotalLists = 0;
            this.TotalWebs = 0;
            this.TotalListItems = 0;
            this.TotalSnaps = 0;
            this.LastSnapRunOn = DateTime.MinValue;
            this.TotalSizeOnDisk = 0;
        }
        
        #endregion Methods

        #region Properties

        public System.Windows.Input.ICommand ReloadCommand
        {
            get
            {
                return this.reloadCommand ?? (this.reloadCommand = new Core.ViewModel.RelayCommand(async obj =>
                {
                    // Clearing before Reload empties the display while the repository reloads.
                    // LoadStatsAsync resets again before it counts.
                    this.ResetStats();

                    // Reload runs first so the load reads the refreshed settings and snaps.
                    this._archiveRepository.Reload();
                    await this.LoadStatsAsync();
                }));
            }
        }

        public System.Windows.Input.ICommand GoToFileShareCommand
        {
            get
            {
                return this.linkToFSCommand ?? (this.linkToFSCommand = new Core.ViewModel.RelayCommand(GoToFileShareCommandExecute));
            }
        }

        /// <summary>
        /// Does nothing when the command parameter is null, and otherwise ignores the parameter's
        /// value. A process is started on the trimmed path only when the folder exists.
        /// </summary>
        private void GoToFileShareCommandExecute(object obj)
        {
            if (obj != null)
            {
                try
                {
                    if (!string.IsNullOrWhiteSpace(this.TargetUrl) && Directory.Exists(this.TargetUrl))
                    {
                        System.Diagnostics.Process.Start(this.TargetUrl.Trim());
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "RepoStatsViewModel", "GoToFileShareCommand", ex.Message);
                }
            }
        }

        /// <summary>
        /// Adds up SnapSize for every snap that is not locked. Example: unlocked snaps of 100 and
        /// 250 bytes plus one locked snap give 350.
        /// </summary>
        private async Task CalculateRepoSizeOnDiskAsync()
        {
            var totalSnapSizeInBytes = 0L;
            try
            {
                var snaps = await this._archiveRepository.Snaps;

                foreach (var snap in snaps)
                {
                    if (snap.IsLocked()) continue;

                    var tSize = await snap.SnapSize;
                    totalSnapSizeInBytes += tSize;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RepoStatsViewModel", "CalculateRepoSizeOnDiskAsync", ex.Message);
            }

            // This sits outside the try, so after a failure the partial sum gathered so far is
            // still published.
            this.TotalSizeOnDisk = totalSnapSizeInBytes;
        }

        /// <summary>
        /// Every setter below raises PropertyChanged under the property's own name, even when the
        /// value has not changed.
        /// </summary>
        public string ArchiveName
        {
            get { return repoName; }
            set
            {
                repoName = value;
                RaisePropertyChanged("ArchiveName");
            }
        }

        public long TotalItemsAdded
        {
            get { return totalItemsAdded; }
            set
            {
                totalItemsAdded = value;
                RaisePropertyChanged("TotalItemsAdded");
            }
        }

        public long TotalWebs
        {
            get { return totalWebs; }
            set
            {
                totalWebs = value;
                RaisePropertyChanged("TotalWebs");
            }
        }

        public long TotalLists
        {
            get { return totalLists; }
            set
            {
                totalLists = value;
                RaisePropertyChanged("TotalLists");
            }
        }

        public long TotalListItems
        {
            get { return totalListItems; }
            set
            {
                totalListItems = value;
                RaisePropertyChanged("TotalListItems");
            }
        }

        /// <summary>
        /// Holds the byte total from CalculateRepoSizeOnDiskAsync and stays 0 until that task
        /// finishes.
        /// </summary>
        public long TotalSizeOnDisk
        {
            get { return totalSizeOnDisk; }
            set
            {
                totalSizeOnDisk = value;
                RaisePropertyChanged("TotalSizeOnDisk");
            }
        }

        public long TotalSnaps
        {
            get { return totalSnaps; }
            set
            {
                totalSnaps = value;
                RaisePropertyChanged("TotalSnaps");
            }
        }

        public DateTime LastSnapRunOn
        {
            get { return lastSnapTime; }
            set
            {
                lastSnapTime = value;
                RaisePropertyChanged("LastSnapRunOn");
            }
        }

        public DateTime NextSnapRunOn
        {
            get { return nextSnapTime; }
            set
            {
                nextSnapTime = value;
                RaisePropertyChanged("NextSnapRunOn");
            }
        }

        public bool IsScheduled
        {
            get { return isScheduled; }
            set
            {
                isScheduled = value;
                RaisePropertyChanged("IsScheduled");
            }
        }

        /// <summary>
        /// LoadStatsAsync sets this to "Archiving..." when the repository is locked and to "Idle"
        /// otherwise.
        /// </summary>
        public string Status
        {
            get { return status; }
            set
            {
                status = value;
                RaisePropertyChanged("Status");
            }
        }

        public bool IsLocked
        {
            get { return isLocked; }
            set
            {
                isLocked = value;
                RaisePropertyChanged("IsLocked");
            }
        }

        /// <summary>
        /// Holds the folder path built by LoadStatsAsync, which GoToFileShareCommand opens.
        /// </summary>
        public string TargetUrl
        {
            get { return targetUrl; }
            set
            {
                targetUrl = value;
                RaisePropertyChanged("TargetUrl");
            }
        }

        #endregion Properties
    }
}
