/*
 * Creates a new archive repository from the page's view model and, on success, opens it on a
 * repository page and selects it on the home page. The create handler checks the entered name and
 * that the common repository folder exists before asking the view model to build the repository.
 * Both the cancel and create handlers close the page first.
 */
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;
using Manager.Utilities;
using Manager.ViewModel;
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for NewRepositoryPage.xaml
    /// </summary>
    public partial class NewRepositoryPage : ContentPage
    {
        public NewRepositoryPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
            this.PageTitle = "New Archive Repository";
            this.PageDescription = "Create a new archive repository to archive content from SharePoint";
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.ClosePage();
            this.CancelFlyoutOrPage();
        }

        private void CreateBtn_Click(object sender, RoutedEventArgs e)
        {
            this.ClosePage();
            NewRepositoryPageViewModel viewModel = this.DataContext as NewRepositoryPageViewModel;
            // A blank or whitespace-only name ends the handler silently, with no repository
            // created and no message shown.
            if (!string.IsNullOrWhiteSpace(viewModel.Name))
            {
                // Directory.Exists also returns false when the folder cannot be read, so a missing
                // or unreadable shared folder shows the permission notification and nothing is
                // created.
                if (!System.IO.Directory.Exists(Core.Product.CommonArchiveRepositoryFolderPath))
                {
                    NotificationBoxHelper.OpenPermissionNotification("Access denied.", "Click here to access the folder", "Notification");
                    return;
                }

                ArchiveRepository repository = viewModel.CreateRepo();
                // Navigation happens only when CreateRepo returned a repository whose settings are
                // present; a null result or null settings leaves the page as it is.
                if (repository?.ArchiveSettings != null)
                {
                    this.CreateBtn.IsEnabled = false;
                    if (repository != null)
                    {
                        RepositoryPage box = ContentPageHelper.GetOrCreatePage<RepositoryPage>();
                        box.DataContext = new RepositoryPageViewModel(repository);
                        NavigationHelper.Current.Navigate(box);
                        // The home view model is fetched so the repository page keeps a reference
                        // to it, and so the new repository's item can be found there and made the
                        // selected, focused one.
                        HomePageViewModel homeViewModel = ContentPageHelper.GetViewModel<HomePage,HomePageViewModel>();
                        (box.DataContext as RepositoryPageViewModel).HomePageViewModel = homeViewModel;
                        RepoViewModel repoViewModel = homeViewModel.GetRepoViewModel(repository);
                        homeViewModel.SelectedRepoItem = repoViewModel;
                        homeViewModel.IsFocused = true;
                    }
                }
            }
        }
    }
}
