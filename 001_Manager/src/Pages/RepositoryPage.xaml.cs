/*
 * Shows one archive repository, reacts to its lock file appearing or disappearing, and opens
 * flyouts for adding content, archiving, searching and editing settings. ListenerLocation is empty
 * until OnPageLoaded sets it to the repository's settings folder. Create and delete events are
 * queued onto the UI dispatcher and act only when the path is the repository's lock file: they
 * refresh the job-running flag and reload the snapshots. The add handler connects through a
 * credential dialog and shows the explorer page in a flyout, or reuses a cached explorer page if
 * one exists.
 */
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;
using Manager.Dialogs;
using Manager.Utilities;
using Manager.View;
using Manager.ViewModel;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RepositoryPage.xaml
    /// </summary>
    public partial class RepositoryPage : ContentPage, IWorkerFileListener
    {
        string listenerLocation = string.Empty;

        public RepositoryPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        #region IWorkerFileListener

        public string ListenerLocation
        {
            get
            {
                return this.listenerLocation;
            }
        }

        public string ListenerFilter
        {
            get
            {
                // Every file in the folder matches; the handlers pick out the lock file themselves
                // by comparing full paths.
                return "*.*";
            }
        }

        public async Task OnWorkerFileCreatedAsync(string filePath)
        {
            // BeginInvoke runs the async lambda on the UI thread. The awaited operation completes
            // when the lambda reaches its first pending await, not when the snapshot reload
            // finishes.
            await Application.Current.Dispatcher.BeginInvoke(new Action(async () =>
            {
                RepositoryPageViewModel dataContext = ((RepositoryPageViewModel)this.DataContext);
                ArchiveRepository repository = dataContext.Repo;
                // The comparison ignores case, so a reported path that differs only in letter case
                // still matches the lock file.
                if (repository.RepoLockFilePath.Equals(filePath, StringComparison.InvariantCultureIgnoreCase))
                {
                    // The file is checked again on the UI thread, so a create event whose lock
                    // file is already gone by then is ignored.
                    if (System.IO.File.Exists(filePath) == true)
                    {
                        // The flag is taken from the repository's own IsLocked check rather than
                        // assumed from the event type.
                        dataContext.IsArchiveJobRun = repository.IsLocked();
                        await dataContext.ReloadSnapsAsync();
                    }
                }
            }));
        }

        public async Task OnWorkerFileDeletedAsync(string filePath)
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(async () =>
            {
                RepositoryPageViewModel dataContext = ((RepositoryPageViewModel)this.DataContext);
                ArchiveRepository repository = dataContext.Repo;
                if (repository.RepoLockFilePath.Equals(filePath, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Unlike the create handler there is no existence check here, so every
                    // reported delete of the lock file updates the flag and reloads.
                    dataContext.IsArchiveJobRun = repository.IsLocked();
                    await dataContext.ReloadSnapsAsync();
                }
            }));
        }
        #endregion

        /// <summary>
        /// The listener location, title and description are set synchronously before LoadAsync is
        /// awaited, so they are in place before loading completes.
        /// </summary>
        protected async override void OnPageLoaded()
        {
            base.OnPageLoaded();
            RepositoryPageViewModel viewModel = this.DataContext as RepositoryPageViewModel;
            listenerLocation = viewModel.Repo.RepoSettingsFolderPath;

            this.PageTitle = viewModel.Name;
            this.PageDescription = viewModel.Description;

            await viewModel.LoadAsync();
        }

        private async void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            //Check: Is a SharePoint explorer page already open
            if (ContentPageHelper.IsPageCached<SharePointExplorerPage>())
            {
                //Navigate back to the SP item picker page when SP items are already retrieved
                SharePointExplorerPage explorerPage = ContentPageHelper.GetPage<SharePointExplorerPage>();
                this.ShowInsideFlyout(explorerPage);
                return;
            }

            RepositoryPageViewModel viewModel = this.DataContext as RepositoryPageViewModel;

            //Get repository settings to fill the sp package
            ArchiveSettings settings = await ArchiveSettings.LoadProjectAsync(System.IO.Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, viewModel.Name, "Settings"));

            // The credential view model is built on the repository view model, and it loads recent
            // URLs and runs WindowLoad before the dialog is created and shown.
            SPCredentialViewModel spCredentialViewModel = new SPCredentialViewModel(viewModel);
            await spCredentialViewModel.LoadRecentSiteUrl();
            spCredentialViewModel.WindowLoad.Execute(null);

            //Recently connected sites
            foreach (ArchiveSource source in settings.ContentSources)
            {
                // Each source with a URL adds an entry, but the visibility flag keeps only the
                // last source's outcome. For example, sources with URLs A and B followed by one
                // with an empty URL give two entries and a false flag; no sources leave the flag
                // unchanged.
                if(!string.IsNullOrWhiteSpace(source.Url))
                {
                    spCredentialViewModel.ConnectedSites.Add(new ConnectedSitesStats() { Url = source.Url, ProfileName = source.Profile.Name, Mode = source.Profile.AuthenticationMode });
                    spCredentialViewModel.ShowRecentlyConnectedSites = true;
                }
                else
                {
                    spCredentialViewModel.ShowRecentlyConnectedSites = false;
                }
            }

            SPCredentialDialog box = new SPCredentialDialog() { DataContext = spCredentialViewModel, Owner = Application.Current.MainWindow};
            box.Activate();
            // ShowDialog blocks until the dialog closes. Success is then judged by whether
            // viewModel.Context was set, not by the dialog's return value.
            box.ShowDialog();

            //if successfully connected to sp then we should show list of sp items to archive
            if (viewModel.Context != null)
            {
                ItemsToArchiveViewModel archiveItemsPage = viewModel.ArchiveItemsViewModel;
                // The explorer view model wraps both the credential and repository view models and
                // is also stored on the archive items view model, whose new-repository option is
                // collapsed here.
                archiveItemsPage.NewArchiveRepoVisibility = Visibility.Collapsed;
                SharePointExplorerPageViewModel vm = new SharePointExplorerPageViewModel(spCredentialViewModel, viewModel);

                vm.MasterListViewModel.ArchiveMenuButtonVisibility = Visibility.Visible;
                archiveItemsPage.ExplorerViewModel = vm;
                SharePointExplorerPage page = ContentPageHelper.GetOrCreatePage<SharePointExplorerPage>();
                page.DataContext = vm;

                this.ShowInsideFlyout(page);
            }
            viewModel = null;
            settings = null;
            spCredentialViewModel = null;
        }

        private void ArchiveBtn_Click(object sender, RoutedEventArgs e)
        {
            ArchiveSelectionPage selectionPage = new ArchiveSelectionPage();
            // A fresh selection page is built on each click and receives the current repository
            // view model.
            ArchiveSelectionPageViewModel selectionViewModel = new ArchiveSelectionPageViewModel(this.DataContext as RepositoryPageViewModel);
            selectionPage.DataContext = selectionViewModel;
            this.ShowInsideFlyout(selectionPage);
        }

        private void SearchSPContent_Click(object sender, RoutedEventArgs e)
        {
            RepositoryPageViewModel viewModel = this.DataContext as RepositoryPageViewModel;
            RepositorySearchPage searchPage = new RepositorySearchPage(viewModel.Name);
            SearchPageViewModel searchViewModel = searchPage.DataContext as SearchPageViewModel;

            //Search scope hard coded to repo
            searchViewModel.RepoScopeName = viewModel.Name;
            searchViewModel.SelectedRepoIndex = 1;

            this.ShowInsideFlyout(searchPage);
        }

        private void SettingsBtn_Click(object sender, RoutedEventArgs e)
        {
            ArchiveSettingsPage settingsPage = new ArchiveSettingsPage();
            ArchiveSettingsPageViewModel settingsViewModel = settingsPage.DataContext as ArchiveSettingsPageViewModel;
            RepositoryPageViewModel viewModel = this.DataContext as RepositoryPageViewModel;
            // The settings page is seeded with the repository view model's current settings, name,
            // description and tags, and also gets that view model itself.
            settingsViewModel.Settings = viewModel.Settings;
            settingsViewModel.Name = viewModel.Name;
            settingsViewModel.Description = viewModel.Description;
            settingsViewModel.Tags = viewModel.Tags;
            settingsViewModel.RepositoryPageViewModel = viewModel;
            this.ShowInsideFlyout(settingsPage);
        }
    }
}
