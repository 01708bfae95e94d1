/*
 * Code-behind for the archive explorer page, where items are chosen for restore to SharePoint. On
 * load it drives the RestoreExplorerPageViewModel in a fixed order. First the current SharePoint
 * web is pushed onto the breadcrumb, then the master list is loaded for that same web, and then
 * the archive explorer view model is told its flyout collapsed. Each step is awaited before the
 * next one starts.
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
    /// Interaction logic for RestoreExplorerPage.xaml
    /// </summary>
    public partial class RestoreExplorerPage : ContentPage
    {
        public RestoreExplorerPage() :
            base(Guid.NewGuid())
        {
            InitializeComponent();

            PageTitle = "Archive Explorer";
            PageDescription = "Select items that you want to restore to SharePoint";
        }

        protected override async void OnPageLoaded()
        {
            // Unlike the search pages, base loading runs first, before any view model work.
            base.OnPageLoaded();

            try
            {
                // A missing DataContext, or one of another type, makes this null, so the next
                // access throws and the catch logs it.
                var restoreExplorerPageViewModel = DataContext as RestoreExplorerPageViewModel;

                var sharepointMasterListViewModel = restoreExplorerPageViewModel.SharepointMasterListViewModel;

                await restoreExplorerPageViewModel.SharepointBreadcrumbViewModel.AddToCollection(restoreExplorerPageViewModel.ContextContainer.CurrentSPContext.Web);

                // The list is loaded for the same web that was just added to the breadcrumb, so
                // the two show the same site.
                await sharepointMasterListViewModel.LoadAsync(restoreExplorerPageViewModel.ContextContainer.CurrentSPContext.Web, false);

                await restoreExplorerPageViewModel.ArchiveExplorerViewModel.OnFlyoutCollapsed();

                DataContext = restoreExplorerPageViewModel;
            }
            catch (Exception ex)
            {
                // Any failure ends the sequence at that step. Steps that already ran are left as
                // they are, and the error is only logged.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RestoreExplorerPage", "Load", ex.Message);
            }
        }

        #region Event Handlers
        private void OnCancelButtonClicked(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        private void OnTogglePaneButtonClicked(object sender, RoutedEventArgs e)
        {
            (((sender as Button).Content) as ActionButtonViewModel).GeometryData = TogglePageExpansion();
        }
        #endregion
    }
}
