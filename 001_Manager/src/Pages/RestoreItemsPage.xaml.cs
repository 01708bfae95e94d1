/*
 * Code-behind for the restore items page. Its buttons open the archive explorer or the restore
 * search page inside a flyout.
 */
using Core.Restore;
using Manager.View;
using Manager.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RestoreItemsPage.xaml
    /// </summary>
    public partial class RestoreItemsPage : ContentPage
    {
        public RestoreItemsPage() : base("PRODUCT-RESTOREITEMS-PAGE")
        {
            InitializeComponent();
        }
        
        
        #region Event Handlers
        private void OnCompareRestore(object sender, RoutedEventArgs e)
        {
            ArchiveExplorerPage archiveExplorerPage = new ArchiveExplorerPage();

            // A fresh view model built on this explorer page's own PageViewService. Snap search
            // visibility keeps its default here, unlike on the restore home page.
            archiveExplorerPage.DataContext = new ArchiveExplorerPageViewModel(archiveExplorerPage.PageViewService);

            ShowInsideFlyout(archiveExplorerPage);
        }
        
        private void OnEditPlan(object sender, RoutedEventArgs e)
        {
            
        }

        private void OnAddNewItem(object sender, RoutedEventArgs e)
        {
            // No DataContext is assigned here, so the search page loads with whatever its own
            // construction provides.
            RestoreSearchPage archiveSearchPage = new RestoreSearchPage();

            ShowInsideFlyout(archiveSearchPage);
        }

        #endregion
    }
}
