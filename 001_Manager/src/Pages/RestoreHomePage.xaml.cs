/*
 * Code-behind for the restore home page, which opens the restore search, archive explorer and
 * settings pages in flyouts and also listens for worker files. As an IWorkerFileListener it
 * exposes a watch folder, built on load under the common user data folder, and a filter that
 * matches every file. When a file is created or deleted there, the handlers switch to the
 * dispatcher. If the file is the workspace's restore-details lock file, they refresh the
 * running-job flag and reload the restore history. Other files in the folder are ignored.
 */
using Core;
using Core.Restore;
using Manager.Utilities;
using Manager.View;
using Manager.ViewModel;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RestoreHomePage.xaml
    /// </summary>
    public partial class RestoreHomePage : ContentPage, IWorkerFileListener
    {
        /// <summary>
        /// Stays empty until OnPageLoaded runs, so ListenerLocation returns an empty string before
        /// the page has loaded.
        /// </summary>
        private string _restoreFolder = string.Empty;
        public RestoreHomePage() :
            base("PRODUCT-RESTORE-HOME-PAGE")
        {
            InitializeComponent();
        }

        protected override void OnPageLoaded()
        {
            base.OnPageLoaded();

            // For example, a common user data folder of C:\Data gives C:\Data\Restore\Settings.
            _restoreFolder = Path.Combine(Core.Product.CommonUserDataFolderPath, "Restore", "Settings");
        }

        #region Event Handlers
        private void OnSearchRestoredItemsClick(object sender, RoutedEventArgs e)
        {
            RestoreSearchPage restoreSearchPage = new RestoreSearchPage();
            
            ShowInsideFlyout(restoreSearchPage);
        }

        private void OnRestoreToClick(object sender, RoutedEventArgs e)
        {
            ArchiveExplorerPage archiveExplorerPage = new ArchiveExplorerPage();

            ArchiveExplorerPageViewModel archiveExplorerPageViewModel = new ArchiveExplorerPageViewModel(archiveExplorerPage.PageViewService);
            // Snap search is hidden before the page is shown. RestoreItemsPage opens the same
            // explorer without changing this setting.
            archiveExplorerPageViewModel.SnapSearchVisibility = false;

            archiveExplorerPage.DataContext = archiveExplorerPageViewModel;

            ShowInsideFlyout(archiveExplorerPage);
        }

        private void OnChangeSettings(object sender, RoutedEventArgs e)
        {
            RestoreSettingsPage configurePage = new RestoreSettingsPage();

            // Relies on the settings page having created its own view model. The home view model's
            // settings, name and description are handed to it, along with a reference back to the
            // home view model.
            RestoreSettingsPageViewModel toViewModel = configurePage.DataContext as RestoreSettingsPageViewModel;
            RestoreHomePageViewModel fromViewModel = DataContext as RestoreHomePageViewModel;

            toViewModel.Settings = fromViewModel.Settings;
            toViewModel.Name = fromViewModel.Name;
            toViewModel.Description = fromViewModel.Description;
            toViewModel.RestoreHomePageViewModel = fromViewModel;

            ShowInsideFlyout(configurePage);
        }
        #endregion

        #region IWorkerFileListener
        public string ListenerLocation
        {
            get
            {
                return _restoreFolder;
            }
        }

        public string ListenerFilter
        {
            get
            {
                // Matches every file name, so the handlers do the narrowing to the lock file.
                return "*.*";
            }
        }

        public async Task OnWorkerFileCreatedAsync(string filePath)
        {
            // The view model is read and changed inside a dispatcher delegate. Awaiting the
            // BeginInvoke operation completes once that delegate has run.
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                RestoreHomePageViewModel restoreHomePageViewModel = DataContext as RestoreHomePageViewModel;

                RestoreWorkspace restoreWorkspace = restoreHomePageViewModel.Workspace;

                // The comparison ignores case, so a path that differs only in letter case, such as
                // a lower-case drive letter, still counts as the lock file.
                if (restoreWorkspace.RestoreDetailsLockFilePath.Equals(filePath, StringComparison.InvariantCultureIgnoreCase))
                {
                    // The lock state is re-read from the workspace rather than inferred from the
                    // event type, which lets creation and deletion share the same logic.
                    restoreHomePageViewModel.IsRestoreJobRun = restoreWorkspace.IsLocked();

                    // Called inside a synchronous Action, so the delegate does not wait for the
                    // history reload to finish.
                    restoreHomePageViewModel.RestoreHistoryViewModel.HistoryItems.LoadHistoriesAsync();
                }

            }));
        }

        public async Task OnWorkerFileDeletedAsync(string filePath)
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                RestoreHomePageViewModel restoreHomePageViewModel = DataContext as RestoreHomePageViewModel;

                RestoreWorkspace restoreWorkspace = restoreHomePageViewModel.Workspace;

                // Same check as the created handler, so deleting the lock file refreshes the flag
                // and the history in the same way.
                if (restoreWorkspace.RestoreDetailsLockFilePath.Equals(filePath, StringComparison.InvariantCultureIgnoreCase))
                {
                    restoreHomePageViewModel.IsRestoreJobRun = restoreWorkspace.IsLocked();

                    restoreHomePageViewModel.RestoreHistoryViewModel.HistoryItems.LoadHistoriesAsync();
                }

            }));
        }
        #endregion

    }
}
