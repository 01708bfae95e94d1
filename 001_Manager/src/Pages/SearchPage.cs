/*
 * Search page with a fixed page key that loads its view model when loaded and, once rendered,
 * starts the index search if a repository scope is already set.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Core.Archive;
using Manager.ViewModel;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for SearchPage.xaml
    /// </summary>
    public partial class SearchPage : ContentPage
    {
        /// <summary>
        /// A fixed string key, unlike the Guid passed by the restore pages.
        /// </summary>
        public SearchPage() : base("PRODUCT-SEARCH-PAGE")
        {
            InitializeComponent();

            this.PageTitle = "Search";
            this.PageDescription = "Search archived content";
        }

        /// <summary>
        /// The base load call sits in finally, so it runs even when loading the view model throws.
        /// </summary>
        protected async override void OnPageLoaded()
        {
            try
            {
                await (DataContext as SearchPageViewModel).LoadAsync();
            }
            catch (Exception exc)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(SearchPage), nameof(OnPageLoaded), exc.Message);
            }
            finally
            {
                base.OnPageLoaded();
            }
        }

        protected async override void OnPageRendered()
        {
            SearchPageViewModel viewModel = DataContext as SearchPageViewModel;
            // Search starts automatically only once the page has loaded and a
            // repository scope name is already set.
            if (this.isPageLoaded && !string.IsNullOrWhiteSpace(viewModel.RepoScopeName))
            {
                await viewModel.CommenceSearchIndexAsync();
                // The repository scope is selected only after the index search call has completed.
                viewModel.SelectRepoScope();
            }
            base.OnPageRendered();
        }
    }
}
