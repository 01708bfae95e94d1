/*
 * Code-behind for a repository detail view whose open button switches the host to that
 * repository's page, provided the repository's archived data is still present.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using Manager.ViewModel;
using System.IO;
using Manager.Pages;
using Manager.Utilities;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchiveRepoDetailView.xaml
    /// </summary>
    public partial class ArchiveRepoDetailView : ContentView
    {
        public ArchiveRepoDetailView()
        {
            InitializeComponent();
        }

        private void btnOpen_Click(object sender, RoutedEventArgs e)
        {
            var repo = this.DataContext as RepoViewModel;
            if (repo != null)
            {
                var archiveRepo = new Core.Archive.ArchiveRepository(repo.Name);
                // The repository counts as available only if Detail.xml exists in its settings
                // folder; otherwise the user is notified and nothing changes.
                if (!File.Exists(System.IO.Path.Combine(archiveRepo.RepoSettingsFolderPath, "Detail.xml")))
                {
                    NotificationBoxHelper.OpenNotification("The archived content is not available in the repository location.", "Notification");
                    return;
                }
                var repoPageViewModel = new RepositoryPageViewModel(archiveRepo);
                var homepage = ContentPageHelper.GetViewModel<HomePage, HomePageViewModel>();
                repoPageViewModel.HomePageViewModel = homepage;
                // The current page session is ended and a new one is started before RepositoryPage
                // is fetched or created, and the existing home page view model is linked to the
                // new page's view model.
                ContentPageHelper.CloseSession();
                ContentPageHelper.StartSession();
                var repositoryPage = ContentPageHelper.GetOrCreatePage<RepositoryPage>();
                repositoryPage.DataContext = repoPageViewModel;
                // The repository's settings are published globally on Core.Product before
                // navigation.
                Core.Product.RepoSettings = archiveRepo.ArchiveSettings;
                ContentViewHost?.Navigate(repositoryPage);
            }
        }
    }
}
