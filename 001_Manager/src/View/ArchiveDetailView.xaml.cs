/*
 * Code-behind for the archive detail view, turning the current archive selection into restore or
 * export actions through its ArchiveDetailViewModel. AddToRestore_Click loads the source details,
 * skips sources already queued, loads the target details, appends a RestoreItem to the restore
 * page's list, then updates the sidebar badge and shows a notification. AddToExport_Click opens a
 * modal export dialog for the selected item. Both handlers are async void and catch every
 * exception, logging only its message rather than letting it escape.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using Manager.ViewModel;
using System.Web.SessionState;
using Core.Restore.Models;
using Core.Restore;
using Manager.Pages;
using Manager.Utilities;
namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchiveDetailView.xaml
    /// </summary>
    public partial class ArchiveDetailView : ContentView
    {
        public ArchiveDetailView()
        {
            this.InitializeComponent();

        }

        private async void AddToRestore_Click(object sender,RoutedEventArgs e)
        {
            try
            {
                var viewModel = this.DataContext as ArchiveDetailViewModel;
                // Falls back to default settings when the product has none; they are used only if
                // the restore page's view model has to be rebuilt.
                var restoreSettings = Core.Product.RestoreSettings ?? new RestoreSettings();

                var page = ContentPageHelper.GetOrCreatePage<RestoreHomePage>();

                var restoreHomePage = page.DataContext as RestoreHomePageViewModel;
                // If the page's view model has no items list, a fresh view model replaces it and
                // is bound to the page, so the item added below lands in the list the page
                // displays.
                if (restoreHomePage.ItemsToRestoreViewModel == null)
                {
                    restoreHomePage = new RestoreHomePageViewModel(restoreSettings);
                    page.DataContext = restoreHomePage;
                }

                var source = await viewModel.LoadSourceDetails();
                // Matches on ArchiveSourceUrl against the source URL, ignoring case with invariant
                // culture, so "/Docs/A" and "/docs/a" count as one source; a match shows a notice
                // and returns before the target is loaded.
                if ((from restoreItem in restoreHomePage.ItemsToRestoreViewModel.RestoreItems
                     where restoreItem.ArchiveSourceUrl.Equals(source.Url, StringComparison.InvariantCultureIgnoreCase)
                     select restoreItem).Count() > 0)
                {
                    NotificationBoxHelper.OpenRestoreNotification("Item already exists", "Click here to view restore items", "Notification");

                    return;
                }

                var target = await viewModel.LoadTargetDetails();

                RestoreItem restoreItem1 = new RestoreItem(source, target);

                restoreHomePage.ItemsToRestoreViewModel.AddItem(restoreItem1);


                // The count is read after the add, so it includes the new item and becomes the
                // badge total.
                int count = restoreHomePage.ItemsToRestoreViewModel.RestoreItems.Count;

                AppSideBarHelper.RestoreItem.BadgeText = count;
                // A count of exactly 1 gets the singular message; a third add, for example, shows
                // "3 items added in the restore list so far." under the heading "Items to
                // restore".
                if (count == 1)
                {
                    NotificationBoxHelper.OpenRestoreNotification("An item added in the restore list successfully.", "Click here to view restore list", "Notification");
                }
                else
                {
                    NotificationBoxHelper.OpenRestoreNotification($"{count} items added in the restore list so far.", "Click here to view all of them", "Items to restore");
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is recorded, with an empty Guid.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailView", "AddToRestore_Click", ex.Message);
            }
        }

        private async void AddToExport_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var viewModel = this.DataContext as ArchiveDetailViewModel;

                var filename = string.Empty;
                // The filename comes from whichever master list is active: the explorer one when
                // ExplorerViewModel is set, otherwise the search one.
                if (viewModel.ExplorerViewModel != null)
                {
                    filename = viewModel.ExplorerViewModel.MasterListViewModel.SelectedItem.Name;
                }
                else
                {
                    filename = viewModel.SearchViewModel.MasterListViewModel.SelectedItem.Name;
                }
                var exportDialog = new Manager.Dialogs.ExportDialog();
                var exportWindowViewModel = new Manager.ViewModel.ExportWindowViewModel(viewModel, filename);

                if (viewModel.ExplorerViewModel != null)
                {
                    // For a file selection the list option is turned off; other item types leave
                    // IsListEnable at whatever ExportWindowViewModel sets.
                    if (viewModel.ExplorerViewModel.MasterListViewModel.SelectedItem.ItemType == ArchiveListViewItemType.File)
                    {
                        exportWindowViewModel.IsListEnable = false;
                    }
                }
                else
                {
                    if (viewModel.SearchViewModel.MasterListViewModel.SelectedItem.ItemType == ArchiveListViewItemType.File)
                    {
                        exportWindowViewModel.IsListEnable = false;
                    }
                }

                var mainWindow = Application.Current.MainWindow as MainWindow;
                // Owning the dialog by the main window keeps it above that window.
                exportDialog.Owner = mainWindow;

                exportDialog.Activate();

                exportDialog.DataContext = exportWindowViewModel;

                // The DataContext is assigned first so the dialog's bindings see the view model;
                // ShowDialog then blocks until the dialog closes.
                exportDialog.ShowDialog();

            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailView", "AddToExport_Click", ex.Message);
            }
        }
    }
}
