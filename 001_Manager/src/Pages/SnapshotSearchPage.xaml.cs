/*
 * Runs the view model's search indexing once the page loads and logs any failure instead of
 * letting it escape. It also wires the toggle and close buttons to the base page's expansion and
 * cancel helpers.
 */
namespace Manager.Pages
{
    using Manager.View;
    using Manager.ViewModel;
    using System;
    using System.Windows;
    using System.Windows.Controls;

    public partial class SnapshotSearchPage : ContentPage
    {
        private readonly string _repoName;

        public SnapshotSearchPage() : base(default(System.Guid))
        {
            InitializeComponent();
        }

        /// <summary>
        /// Chains to the parameterless constructor so the XAML is initialized before the repository
        /// name is stored.
        /// </summary>
        public SnapshotSearchPage(string repoName) : this()
        {
            _repoName = repoName;
        }

        protected async override void OnPageLoaded()
        {
            try
            {
                await (DataContext as SearchPageViewModel).CommenceSearchIndexAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger()
                    .WriteError(Guid.Empty, "SnapshotSearchPage","OnPageLoaded",ex.Message);
            }
            finally
            {
                // Sits in finally so the base load handling runs whether indexing finished or
                // threw.
                base.OnPageLoaded();
            }



        }

        /// <summary>
        /// The button's content view model receives the geometry returned by TogglePageExpansion,
        /// so its icon follows the new expansion state.
        /// </summary>
        private void ToggleButton_Click(object sender, RoutedEventArgs e)
        {
            (((sender) as Button).Content as ActionButtonViewModel).GeometryData = TogglePageExpansion();
        }

        private void Button_Click(object sender, RoutedEventArgs e) => CancelFlyoutOrPage();

        public string RepoName => _repoName;
    }
}
