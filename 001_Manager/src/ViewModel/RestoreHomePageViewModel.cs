/*
 * Drives the restore home page. It keeps the restore settings, a workspace built from them, the
 * view model of items chosen for restore, and related page view models. The settings constructor
 * checks the workspace lock to seed IsRestoreJobRun and builds the items view model with a
 * reference back to this page. Commands are created on first access and then reused.
 * CommenceRestoreCommand saves the settings through SaveSettingsAsync and then starts the restore,
 * but only when at least one restore item exists.
 */
using Core.Restore;
using Core.Restore.Models;
using Core.ViewModel;
using Manager.Utilities;
using System;
using System.IO;
using System.Linq;
using System.Windows.Input;
using System.Threading.Tasks;
using Core.FileSystem;
using Pelvera.SharePoint.Core;
using Core;
using Core.Utilities;

namespace Manager.ViewModel
{
    public class RestoreHomePageViewModel : ViewModelBase
    {
        protected readonly FileSystemHandler fileHandler;
        string nameValue, descriptionValue, tagsValue;
        RestoreSettings settings;
        ItemsToRestoreViewModel itemsToRestoreViewModel;
        RepoStatsViewModel repoStatsViewModel;
        RestoreHistoryViewModel restoreHistoryViewModel;
        SPClaimsContext context;
        string repoScreenShare = "Auto";
        bool enableRestoreButton;
        RestoreWorkspace workspace;
        bool isRestoreJobRun;

        /// <summary>
        /// Leaves settings, workspace, the items view model and fileHandler null, so the save and
        /// restore commands would fail on null references until a settings-based instance is used.
        /// </summary>
        public RestoreHomePageViewModel()
        {
        }

        public RestoreHomePageViewModel(RestoreSettings settings)
        {
            this.settings = settings;
            this.workspace = new RestoreWorkspace(settings);
            // The lock state is read once here; afterwards IsRestoreJobRun changes only through
            // its setter.
            isRestoreJobRun = this.workspace.IsLocked();
            this.itemsToRestoreViewModel =new ItemsToRestoreViewModel(this);
            fileHandler = FileSystemHandler.CreateHandler();
        }

        public string Name { get { return nameValue; } set { nameValue = value; NotifyPropertyChanged("Name"); } }
        public RestoreSettings Settings { get { return settings; } set { settings = value; NotifyPropertyChanged("Settings"); } }
        public RestoreWorkspace Workspace { get { return this.workspace; } set { this.workspace = value; NotifyPropertyChanged("Workspace"); } }
        public string Description { get { return descriptionValue; } set { descriptionValue = value; NotifyPropertyChanged("Description"); } }
        public string Tags { get { return tagsValue; } set { tagsValue = value; NotifyPropertyChanged("Tags"); } }
        public string RepoScreenShare { get { return repoScreenShare; } set { repoScreenShare = value; NotifyPropertyChanged("RepoScreenShare"); } }

        public RestoreHistoryViewModel RestoreHistoryViewModel { get { return restoreHistoryViewModel; } set { restoreHistoryViewModel = value; NotifyPropertyChanged("RestoreHistoryViewModel"); } }

        /// <summary>
        /// StatsViewModel and Context raise no change notification, so a bound view does not
        /// refresh when they are replaced.
        /// </summary>
        public RepoStatsViewModel StatsViewModel
        {
            get
            {
                return repoStatsViewModel;
            }
            set
            {
                repoStatsViewModel = value;
            }
        }
        public SPClaimsContext Context
        {
            get
            {
                return context;
            }
            set
            {
                context = value;
            }
        }
        private ICommand commenceRestoreCommand;

        public ICommand CommenceRestoreCommand
        {
            get
            {
                return commenceRestoreCommand ??
                    (commenceRestoreCommand = new RelayCommand(async (obj) =>
                    {
                        // An empty restore list shows a notification instead, and then neither
                        // saves nor starts anything.
                        if (ItemsToRestoreViewModel.RestoreItems.Count() > 0)
                        {
                            // The settings file is fully written before CommenceRestore starts.
                            await SaveSettingsAsync();
                            Product.CommenceRestore();
                        }   
                        else
                            NotificationBoxHelper.OpenNotification("Add archive content to restore", "Notification");
                    }));
            }
        }
        /// <summary>
        /// Builds the path Restore\Settings\Detail.xml under the common user data folder, creating
        /// the folder first so that the save does not run against a missing directory.
        /// </summary>
        private async Task SaveSettingsAsync()
        {
            string restoreSettingsRoot = System.IO.Path.Combine(Product.CommonUserDataFolderPath, "Restore", "Settings");
            fileHandler.CreateDirectoryIfNotExists(restoreSettingsRoot);
            await settings.SaveAsync(System.IO.Path.Combine(restoreSettingsRoot, "Detail.xml"));
        }
        private ICommand saveSettingsCommand;
        /// <summary>
        /// Writes the same settings file as the restore command but does not start a restore.
        /// </summary>
        public ICommand SaveSettingsCommand
        {
            get
            {
                return saveSettingsCommand ??
                    (saveSettingsCommand = new RelayCommand(async (obj) => await SaveSettingsAsync()));
            }
        }
        private ICommand loadCommand;

        public ICommand LoadCommand
        {
            get
            {
                return loadCommand ??
                    (loadCommand = new RelayCommand((obj) =>
                    {
                    }));
            }

        }
        /// <summary>
        /// EnableRestoreButton is a plain flag set by callers; it is not computed from the restore
        /// items.
        /// </summary>
        public bool EnableRestoreButton
        {
            get
            {
                return enableRestoreButton;
            }
            set
            {
                enableRestoreButton = value;
                NotifyPropertyChanged("EnableRestoreButton");
            }
        }

        public ItemsToRestoreViewModel ItemsToRestoreViewModel
        {
            get
            {
                return itemsToRestoreViewModel;
            }
            set
            {
                itemsToRestoreViewModel = value;
                NotifyPropertyChanged("ItemsToRestoreViewModel");
            }
        }
        public bool IsRestoreJobRun { get { return isRestoreJobRun; } set { isRestoreJobRun = value; NotifyPropertyChanged("IsRestoreJobRun"); } }

    }
}
