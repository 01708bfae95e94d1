/*
 * Shows the home screen listing archive repositories, with their data loaded through
 * HomePageViewModel when the page loads. From here, the user can open a flyout to create a
 * repository or double-click an existing one to open it. Opening a repository builds a
 * RepositoryPageViewModel linked back to the home view model, stores the repository's settings in
 * Product.RepoSettings, and navigates to a shared RepositoryPage instance.
 */
using Core;
using Core.Archive;
using Manager.View;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.Pages
{
    public partial class HomePage : ContentPage
    {
        public HomePage() : base("PRODUCT-HOME-PAGE")
        {
            this.InitializeComponent();
            this.PageTitle = "Home";
            this.PageDescription = "Home";
        }
        private void btnNewArchiveRepo_Click(object sender, RoutedEventArgs e)
        {
            // GetOrCreatePage returns a reused page instance, so the flyout may show a page
            // carrying state from an earlier visit.
            ShowInsideFlyout(ContentPageHelper.GetOrCreatePage<NewRepositoryPage>());
        }

        protected override async void OnPageLoaded()
        {
            base.OnPageLoaded();
            // The DataContext is expected to be a HomePageViewModel; the repositories load only
            // after the base handler has run.
            await (this.DataContext as Manager.ViewModel.HomePageViewModel).LoadReposAsync(); 
        }

        protected override void OnPageRendered()
        {
            base.OnPageRendered();
            ContentPageHelper.ShowHeader();
            ContentPageHelper.ShowFooter();
        }

        private void ArchiveRepo_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                Manager.ViewModel.HomePageViewModel vm = this.DataContext as Manager.ViewModel.HomePageViewModel;
                ArchiveRepository repository = new ArchiveRepository(vm.SelectedRepoItem.Name);
                // A repository whose settings folder lacks Detail.xml is treated as unavailable:
                // the user gets a notification and no navigation happens.
                if (!File.Exists(Path.Combine(repository.RepoSettingsFolderPath, "Detail.xml")))
                {
                    Utilities.NotificationBoxHelper.OpenNotification("The archived content is not available in the repository location.", "Notification");
                    return;
                }
                Manager.ViewModel.RepositoryPageViewModel repovm = new Manager.ViewModel.RepositoryPageViewModel(repository);
                repovm.HomePageViewModel = vm;

                ContentPageHelper.ShowHeader();
                ContentPageHelper.ShowFooter();

                Manager.Pages.RepositoryPage ContentPage = ContentPageHelper.GetOrCreatePage<RepositoryPage>();
                ContentPage.DataContext = repovm;
                // Product.RepoSettings is global state and is set before navigating, so the
                // repository page sees the selected repository's settings.
                Product.RepoSettings = repository.ArchiveSettings;

                Navigate(ContentPage);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "HomePage", "ArchiveRepo_DoubleClick", new string[] { ex.Message });
            }

        }
    }
}
