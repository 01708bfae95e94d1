/*
 * Code-behind for a restore search page with no repository name. Loading and buttons work as in
 * RepositorySearchPage: the SearchPageViewModel's LoadAsync is awaited, errors are logged, and
 * base loading runs afterwards whether or not the load succeeded.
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
    /// Interaction logic for RestoreSearchPage.xaml
    /// </summary>
    public partial class RestoreSearchPage : ContentPage
    {
        public RestoreSearchPage() :
            base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        protected override async void OnPageLoaded()
        {
            try
            {
                await (DataContext as SearchPageViewModel).LoadAsync();
            }
            catch(Exception ex)
            {
                // Logged with the RepositorySearchPage source name, so entries from this page
                // carry that name in the log.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RepositorySearchPage", "OnPageLoaded", ex.Message);
            }
            finally
            {
                // Placed in finally so base loading happens even when the view model load throws.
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
    }
}
