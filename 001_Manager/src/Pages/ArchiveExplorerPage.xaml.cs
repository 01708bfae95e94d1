using System;
using System.Windows;
using Manager.ViewModel;
using System.Windows.Controls;
using Manager.View;
using System.Windows.Navigation;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for ArchiveExplorerPage.xaml
    /// </summary>
    public partial class ArchiveExplorerPage : ContentPage, IArchiveExplorerPageViewService
    {
        // Constructors
        public ArchiveExplorerPage() : base(Guid.NewGuid())
        {
            InitializeComponent();

            this.PageTitle = "Archive Explorer";
            this.PageDescription = "Select items that you want to restore to SharePoint";
        }

        /// <summary>
        /// Get the page view model instance
        /// </summary>
        private ArchiveExplorerPageViewModel MainViewModel
        {
            get
            {
                // Null when the DataContext has not been set or is another type; callers use it
                // without a check.
                return this.DataContext as ArchiveExplorerPageViewModel;
            }
        }

        // Method overrides
        protected override async void OnPageLoaded()
        {
            // Call base ooad
            base.OnPageLoaded();

            // Load the breadcrumb and list for the archives, repository or snapshot shown
            await this.MainViewModel.OnFlyoutCollapsed();
        }

       
        private void OnCloseButtonClick(object sender, RoutedEventArgs e)
        {
            this.CancelFlyoutOrPage();
        }
               
        private void OnBackButtonMouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Get main window instance and navigation service
            NavigationService ns = (Application.Current.MainWindow as MainWindow).mainFrame.NavigationService;

            if (ns.CanGoBack)
            {
                // Go back
                ns.GoBack();
            }
        }

        private void OnExpandButtonClicked(object sender, RoutedEventArgs e)
        {
            Button expandButton = sender as Button;
            ActionButtonViewModel viewModel = expandButton.Content as ActionButtonViewModel;

            viewModel.GeometryData = this.TogglePageExpansion();
        }


        /// <summary>
        /// Forwards the chosen column grouping to the list view through the page view service.
        /// </summary>
        public void PrepareListView(ListViewColumnGroupType groupType)
        {
            this.archiveexplReportList.SetColumnsViewAs(groupType);
        }
        public IArchiveExplorerPageViewService PageViewService { get { return this; } }

        private void OnCustomizeReportButtonClicked(object sender, RoutedEventArgs e)
        {
            // Leaves the flyout state first so the search page is not opened while this page is
            // itself inside a flyout.
            if (this.IsPageRenderedInsideFlyout)
            {
                // Close flyout state
                this.TogglePageExpansion();
            }

            ArchiveExplorerPageViewModel viewModel = this.DataContext as ArchiveExplorerPageViewModel;
            // viewModel.Repo is read without a null check, while Snap is allowed to be null and
            // then gives a null snapshot name.
            SnapshotSearchPage snapshotSearchPage = new SnapshotSearchPage(viewModel.Repo.Name);
            SearchPageViewModel.Snapshot selectedSnap = new SearchPageViewModel.Snapshot(viewModel?.Snap?.SnapName);

            SearchPageViewModel snapshotSearchPageViewModel = snapshotSearchPage.DataContext as SearchPageViewModel;

            // Set the current repo
            snapshotSearchPageViewModel.SelectedRepoName = viewModel.Repo.Name;
            snapshotSearchPageViewModel.SnapShotText = viewModel?.Snap?.SnapName;

            // Both pickers are set to index 1, which relies on the search page having its entries
            // in that position.
            snapshotSearchPageViewModel.SelectedSnapIndex = 1; // Set the current snap
            snapshotSearchPageViewModel.SelectedRepoIndex = 1; // Set the current repo


            // Set the currently selecte snap name
            snapshotSearchPageViewModel.SelectedSnapName = selectedSnap;

            // Open the snapshot search page in a flyout
            this.ShowInsideFlyout(snapshotSearchPage);
        }
    }
}
