using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Core.Archive;
using Core.Archive.Models;
using Core.ViewModel;
using Manager.Utilities;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    /// <summary>
    /// Settings page for one repository: edits name, description, tags and content sources, and
    /// starts archiving.
    /// </summary>
    public sealed class RepositoryPageViewModel : ViewModelBase
    {
        private string description;
        private bool isArchiveJobRun;
        private string name;
        private string tags;
        private string repoScreenShare = "Auto";
        private ArchiveRepoActionViewModel actionViewModel;
        private HomePageViewModel homePageViewModel;
        private ItemsToArchiveViewModel archiveItemsViewModel;
        private RelayCommand commandCommence;
        private RelayCommand commandSave;
        private RelayCommand commandLoad;

        public RepositoryPageViewModel() { }

        public RepositoryPageViewModel(ArchiveRepository repo)
        {
            Repo = repo;
            name = repo.ArchiveSettings.Name;
            description = repo.ArchiveSettings.Description;
            // Tags are stored as a list and edited as one string joined with ';', the same
            // separator the new repository page splits on.
            tags = string.Join(";", repo.ArchiveSettings.Tags);
            Settings = repo.ArchiveSettings;
            // Read once here; a job started or finished later is not reflected until the page is
            // rebuilt.
            isArchiveJobRun = repo.IsLocked();

            ActionViewModel = new ArchiveRepoActionViewModel(repo);
            // Passes this page so the item list can call back into it.
            ArchiveItemsViewModel = new ItemsToArchiveViewModel(repo.ArchiveSettings, this);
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
        ///     Gets or sets a value indicating whether this instance is archive job run.
        /// </summary>
        /// <value><c>true</c> if this instance is archive job run; otherwise, <c>false</c>.</value>
        public bool IsArchiveJobRun
        {
            get => isArchiveJobRun;
            set
            {
                isArchiveJobRun = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the repo screen share.
        /// </summary>
        /// <value>The repo screen share.</value>
        public string RepoScreenShare
        {
            get => repoScreenShare;
            set
            {
                repoScreenShare = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the stats view model.
        /// </summary>
        /// <value>The stats view model.</value>
        public RepoStatsViewModel StatsViewModel { get; set; }

        /// <summary>
        ///     Gets or sets the context.
        /// </summary>
        /// <value>The context.</value>
        public SPClaimsContext Context { get; set; }

        /// <summary>
        ///     Gets the commence archive command.
        /// </summary>
        /// <value>The commence archive command.</value>
        public ICommand CommenceArchiveCommand
        {
            get
            {
                // Saving runs first so the archive job uses the current content sources.
                return commandCommence ?? (commandCommence = new RelayCommand(async obj =>
                {
                    // The settings file is fully written before CommenceArchive starts.
                    await SaveSettingsAsync();
                    Repo.CommenceArchive();
                }));
            }
        }

        /// <summary>
        ///     Gets the save settings command.
        /// </summary>
        /// <value>The save settings command.</value>
        public ICommand SaveSettingsCommand
        {
            get
            {
                return commandSave ?? (commandSave = new RelayCommand(async obj => await SaveSettingsAsync()));
            }
        }

        private async Task SaveSettingsAsync()
        {
            NotificationBoxHelper.OpenPopup("Saving");
            // Content sources are rebuilt from the list in its current order; removed
            // items drop out and nothing is merged.
            Settings.ContentSources.Clear();
            foreach (ArchiveItemViewModel item in ArchiveItemsViewModel.ArchiveItems)
                Settings.ContentSources.Add(item.Model);
            await Settings.SaveAsync();
        }

        /// <summary>
        ///     Gets or sets the action view model.
        /// </summary>
        /// <value>The action view model.</value>
        public ArchiveRepoActionViewModel ActionViewModel
        {
            get => actionViewModel;
            set
            {
                actionViewModel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the home page view model.
        /// </summary>
        /// <value>The home page view model.</value>
        public HomePageViewModel HomePageViewModel
        {
            get => homePageViewModel;
            set
            {
                homePageViewModel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets the load command.
        /// </summary>
        /// <value>The load command.</value>
        public ICommand LoadCommand
        {
            get
            {
                return commandLoad ?? (commandLoad = new RelayCommand(obj =>
                {
                    // Only acts after LoadAsync has created at least one of the panels.
                    if (SnapsViewModel != null || StatsViewModel != null) ManipulateUi();
                }));
            }
        }

        /// <summary>
        /// Manipulates the User Interface.
        /// </summary>
        internal void ManipulateUi()
        {
            // Any content source, any snap or a context counts as content, which hides the new
            // repository prompt and widens the layout.
            if (ArchiveItemsViewModel.ArchiveItems.Count > 0 || SnapsViewModel?.Snaps?.Count > 0 || Context != null)
            {
                ArchiveItemsViewModel.NewArchiveRepoVisibility = Visibility.Collapsed;
                ActionViewModel.HasItems = true;
                RepoScreenShare = "*";
            }
            else if (StatsViewModel.LastSnapRunOn == DateTime.MinValue)
            {
                ArchiveItemsViewModel.NewArchiveRepoVisibility = Visibility.Visible;
                ActionViewModel.HasItems = false;
                RepoScreenShare = "Auto";
            }
            else
            {
                ActionViewModel.HasItems = false;
                RepoScreenShare = "Auto";
            }
        }

        /// <summary>
        /// Gets or sets the archive items view model.
        /// </summary>
        /// <value>The archive items view model.</value>
        public ItemsToArchiveViewModel ArchiveItemsViewModel
        {
            get => archiveItemsViewModel;
            set
            {
                archiveItemsViewModel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Gets or sets the snaps view model.
        /// </summary>
        /// <value>The snaps view model.</value>
        public SnapsViewModel SnapsViewModel { get; set; }

        /// <summary>
        /// Gets or sets the settings.
        /// </summary>
        /// <value>The settings.</value>
        public ArchiveSettings Settings { get; set; }

        /// <summary>
        ///     Loads the specified repository.
        /// </summary>
        /// <returns>Task.</returns>
        public async Task LoadAsync()
        {
            // Stats load before snaps, and each panel is added after its data is loaded, so both
            // appear in this order.
            StatsViewModel = new RepoStatsViewModel(ActionViewModel.Repo);
            await StatsViewModel.LoadStatsAsync();

            ActionViewModel.Actions.Add(StatsViewModel);

            SnapsViewModel = new SnapsViewModel(ActionViewModel.Repo);
            await SnapsViewModel.LoadSnapsAsync();

            ActionViewModel.Actions.Add(SnapsViewModel);

            // Runs last because it reads the item, snap and stats state just loaded.
            ManipulateUi();
        }

        /// <summary>
        ///     Reloads the snaps.
        /// </summary>
        /// <returns>Task.</returns>
        public async Task ReloadSnapsAsync()
        {
            // Reloads the repository from disk before both panels read it again.
            Repo.Reload();
            await StatsViewModel.LoadStatsAsync();
            await SnapsViewModel.LoadSnapsAsync();
        }

        /// <summary>
        /// Gets the repo.
        /// </summary>
        /// <value>The repo.</value>
        public ArchiveRepository Repo { get; }
    }
}
