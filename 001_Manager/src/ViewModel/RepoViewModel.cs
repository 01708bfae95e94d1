using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Core.Archive;
using Core.Archive.Models;
using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    ///     View model for the repository
    /// </summary>
    public sealed class RepoViewModel : ViewModelBase
    {
        /// <summary>
        ///     The Repository source object
        /// </summary>
        private readonly ArchiveRepository _repo;

        private string description;
        private bool isMinDate;
        private bool isSelected;
        private bool isLocked;
        private DateTime lastSnapRunOn = DateTime.MinValue;
        private RelayCommand commandReload;
        private string name;
        private string tags;
        private string status = "Idle";
        private DateTime vmCreated;
        private DateTime vmModified;
        private DateTime vmLastRunTime;
        private long vmTotalItemsAdded;
        private long vmTotalWebs;
        private long vmTotalLists;
        private long vmTotalListItems;
        private long vmTotalSizeOnDisk;
        private long vmTotalSnaps;

        public RepoViewModel()
        {
        }

        /// <summary>
        ///     Initializes a new instance of the <see cref="RepoViewModel" /> class.
        /// </summary>
        public RepoViewModel(ArchiveRepository repo)
        {
            // Keeps the repository so LoadStatsAsync and ReloadCommand can reread its settings and
            // snaps.
            _repo = repo;
            var settings = repo.ArchiveSettings;

            name = settings.Name;
            description = settings.Description;
            tags = string.Join(";", settings.Tags);
            // Settings times are converted to local time for display.
            vmCreated = settings.Created.ToLocalTime();
            vmModified = settings.Modified.ToLocalTime();

            // Set to now, not read from the repository.
            vmLastRunTime = DateTime.Now;
        }

        /// <summary>
        ///     Resets the collected stats.
        /// </summary>
        private void ResetCollectedStats()
        {
            // Everything is zeroed before counting so a reload never adds to old totals.
            TotalItemsAdded = 0;
            TotalLists = 0;
            TotalWebs = 0;
            TotalListItems = 0;
            TotalSnaps = 0;
            LastSnapRunOn = DateTime.MinValue;
            IsMinDate = true;
            TotalSizeOnDisk = 0;
        }

        /// <summary>
        ///     Loads the stats asynchronous.
        /// </summary>
        /// <returns>Task.</returns>
        internal async Task LoadStatsAsync()
        {
            try
            {
                ResetCollectedStats();

                foreach (var source in _repo.ArchiveSettings.ContentSources)
                {
                    // Each source counts once as an item and once as a list or web by its type,
                    // then adds its own nested totals. For example, one "List" source whose stats
                    // hold 2 webs and 3 lists gives 1 item, 2 webs, 4 lists.
                    ++TotalItemsAdded;
                    if (source.Type == "List")
                        ++TotalLists;
                    else
                        ++TotalWebs;

                    TotalWebs += source.Stats.TotalWebs;
                    TotalLists += source.Stats.TotalLists;
                    TotalListItems += source.Stats.TotalItems;
                }

                var snaps = await _repo.Snaps;
                TotalSnaps = snaps.Count;
                // Latest snap time, or DateTime.MinValue when there are no snaps.
                LastSnapRunOn = snaps.OrderBy(a => a.SnapTime).LastOrDefault()?.SnapTime ?? DateTime.MinValue;
                // Despite its name, IsMinDate is true when at least one snap exists and false when
                // there are none.
                IsMinDate = LastSnapRunOn == DateTime.MinValue ? false : true;

                // Check for locked file for archive job locked status
                IsLocked = _repo.IsLocked();
                // The lock file check is only a snapshot; the status does not change until the
                // next load.
                Status = IsLocked ? "Archiving..." : "Idle";
                // Get the size of the contents on disk
                CalculateRepoSizeOnDisk(snaps);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(RepoViewModel), nameof(LoadStatsAsync),
                    ex.Message);
            }
        }

        /// <summary>
        ///     Reloads this instance.
        /// </summary>
        public ICommand ReloadCommand
        {
            get
            {
                return commandReload ?? (commandReload = new RelayCommand(async obj =>
                {
                    _repo.Reload();
                    await LoadStatsAsync();
                }));
            }
        }

        /// <summary>
        ///     Calculates the repo size on disk in the background.
        /// </summary>
        /// <param name="snaps">The snaps.</param>
        private void CalculateRepoSizeOnDisk(List<ArchiveSnap> snaps)
        {
            // Runs unawaited, so LoadStatsAsync returns before the size is known and
            // TotalSizeOnDisk may update later from a pool thread.
            Task.Run(async () =>
            {
                long total = 0;
                try
                {
                    foreach (var snap in snaps)
                    {
                        // Snaps still being written are skipped, so the total covers finished
                        // snaps only.
                        if (snap.IsLocked())
                            continue;
                        total += await snap.SnapSize;
                    }
                }
                catch (Exception ex)
                {
                    // On failure the sizes summed so far are still published, so the total can be
                    // partial.
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(RepoStatsViewModel), "CalculateRepoSizeOnDiskAsync",
                        ex.Message);
                }

                TotalSizeOnDisk = total;
            });
        }

        /// <summary>
        ///     Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name
        {
            get => name;
            set
            {
                name = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the description.
        /// </summary>
        /// <value>The description.</value>
        public string Description
        {
            get => description;
            set
            {
                description = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the tags.
        /// </summary>
        /// <value>The tags.</value>
        public string Tags
        {
            get => tags;
            set
            {
                tags = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the created.
        /// </summary>
        /// <value>The created.</value>
        public DateTime Created
        {
            get => vmCreated;
            set
            {
                vmCreated = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the modified.
        /// </summary>
        /// <value>The modified.</value>
        public DateTime Modified
        {
            get => vmModified;
            set
            {
                vmModified = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the last run on.
        /// </summary>
        /// <value>The last run on.</value>
        public DateTime LastArchiveRunOn
        {
            get => vmLastRunTime;
            set
            {
                vmLastRunTime = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets a value indicating whether this instance is selected.
        /// </summary>
        /// <value><c>true</c> if this instance is selected; otherwise, <c>false</c>.</value>
        public bool IsSelected
        {
            get => isSelected;
            set
            {
                isSelected = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total items added.
        /// </summary>
        /// <value>The total items added.</value>
        public long TotalItemsAdded
        {
            get => vmTotalItemsAdded;
            set
            {
                vmTotalItemsAdded = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total sites.
        /// </summary>
        /// <value>The total sites.</value>
        public long TotalWebs
        {
            get => vmTotalWebs;
            set
            {
                vmTotalWebs = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total lists.
        /// </summary>
        /// <value>The total lists.</value>
        public long TotalLists
        {
            get => vmTotalLists;
            set
            {
                vmTotalLists = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total list items.
        /// </summary>
        /// <value>The total list items.</value>
        public long TotalListItems
        {
            get => vmTotalListItems;
            set
            {
                vmTotalListItems = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total size on disk.
        /// </summary>
        /// <value>The total size on disk.</value>
        public long TotalSizeOnDisk
        {
            get => vmTotalSizeOnDisk;
            set
            {
                vmTotalSizeOnDisk = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the total snaps.
        /// </summary>
        /// <value>The total snaps.</value>
        public long TotalSnaps
        {
            get => vmTotalSnaps;
            set
            {
                vmTotalSnaps = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the last snap run on.
        /// </summary>
        /// <value>The last snap run on.</value>
        public DateTime LastSnapRunOn
        {
            get => lastSnapRunOn;
            set
            {
                lastSnapRunOn = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets the status.
        /// </summary>
        /// <value>The status.</value>
        public string Status
        {
            get => status;
            set
            {
                status = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is locked.
        /// </summary>
        /// <value><c>true</c> if this instance is locked; otherwise, <c>false</c>.</value>
        public bool IsLocked
        {
            get => isLocked;
            set
            {
                isLocked = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is minimum date.
        /// </summary>
        /// <value><c>true</c> if this instance is minimum date; otherwise, <c>false</c>.</value>
        public bool IsMinDate
        {
            get => isMinDate;
            set
            {
                isMinDate = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets a value indicating whether [repos are loaded].
        /// </summary>
        /// <value><c>true</c> if [repos are loaded]; otherwise, <c>false</c>.</value>
        public bool HasReposLoaded { get; private set; }
    }

}
