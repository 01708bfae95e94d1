/*
 * Code-behind for a search page that can be tied to one repository name, which feeds only the page
 * description and the read-only RepoName property. On load it awaits the SearchPageViewModel's
 * LoadAsync and then lets the base page finish loading, and its buttons either toggle pane
 * expansion or close the flyout through base-class helpers.
 */
using Core.Restore;
using Manager.ViewModel;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RepositorySearchPage.xaml
    /// </summary>
    public partial class RepositorySearchPage : ContentPage
    {
        /// <summary>
        /// Set only by the overloaded constructor, so it is null when the parameterless constructor
        /// is used.
        /// </summary>
        private readonly string _repoName;

        public RepositorySearchPage() :
            base(Guid.NewGuid())
        {
            InitializeComponent();

            PageTitle = "Search";
            // This runs before _repoName is assigned, so the description built here has no name in
            // it.
            PageDescription = "Search '" + _repoName + "' content";
        }

        public RepositorySearchPage(string repoName) :
            this()
        {
            _repoName = repoName;
            // The description is rebuilt here because the chained constructor composed it before
            // the name was set.
            PageDescription = "Search '" + _repoName + "' content";
        }

        protected override async void OnPageLoaded()
        {
            try
            {
                // If DataContext is not a SearchPageViewModel, the as-cast yields null and this
                // call throws, and the catch below logs the error.
                await (DataContext as SearchPageViewModel).LoadAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RepositorySearchPage", "OnPageLoaded", ex.Message);
            }
            finally
            {
                // Placed in finally so base loading still runs when the view model load fails.
                base.OnPageLoaded();
            }
        }

        private void OnTogglePaneButtonClicked(object sender, RoutedEventArgs e)
        {
            (((sender as Button).Content) as ActionButtonViewModel).GeometryData = TogglePageExpansion();
        }
        
        private void OnCancelButtonClicked(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        #region Properties
        /// <summary>
        /// Gets the repository name from which search is initated.
        /// </summary>
        public string RepoName
        {
            get
            {
                return _repoName;
            }
        }

        #endregion
    }
}
