/*
 * Code-behind for an archive list that rebuilds its GridView columns for the current content type,
 * sizes them to the list's width, and turns choices from an item action combo box into actions.
 * Each action text is routed to adding the item to the restore list, opening the export dialog,
 * running version, property or permission commands, opening web or folder locations in the shell,
 * or showing an activity log in a flyout. Adding to the restore list gets or creates the restore
 * page and its view model, rejects a source URL that is already queued, then updates the sidebar
 * badge and shows a notification. Handler failures are written to the error log instead of being
 * rethrown.
 */
using Core.Archive.Models;
using Manager.Pages;
using Manager.ViewModel;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchiveListView.xaml
    /// </summary>
    public partial class ArchiveListView : ContentView
    {
        /// <summary>
        /// Remembers which column group was built last, so that SetColumnsViewAs returns early when
        /// the same group is requested again.
        /// </summary>
        ListViewColumnGroupType columnType;
        public ArchiveListView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Also called directly from ComboBox_SelectionChanged. Being async void, its exceptions
        /// can only be handled by the catch inside it.
        /// </summary>
        private async void MenuItem_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var currentView = this.DataContext as ArchiveListViewModel;
                var selectedItem = currentView.SelectedItem;
                var detailViewModel = currentView.ExplorerViewModel.DetailViewModel;
                // A missing product-level RestoreSettings falls back to a new default settings
                // object. That object is used only if the restore view model has to be recreated.
                var restoreSettings = Core.Product.RestoreSettings ?? new Core.Restore.Models.RestoreSettings();
                var restorePage = ContentPageHelper.GetOrCreatePage<RestoreHomePage>();
                var restoreViewModel = restorePage.DataContext as RestoreHomePageViewModel;
                // The restore page is shared through ContentPageHelper. When its view model has no
                // items collection, the page gets a fresh view model so the AddItem call below has
                // a list to work on.
                if (restoreViewModel.ItemsToRestoreViewModel == null)
                {
                    restoreViewModel = new RestoreHomePageViewModel(restoreSettings);
                    restorePage.DataContext = restoreViewModel;
                }

                // The source is loaded before the target, so a duplicate is rejected before the
                // target details are fetched.
                var source = await detailViewModel.LoadSourceDetails();

                // Duplicates are matched on ArchiveSourceUrl without regard to case, so URLs that
                // differ only in letter case count as the same item.
                if (restoreViewModel.ItemsToRestoreViewModel.RestoreItems.Where(x => x.ArchiveSourceUrl.Equals(source.Url, StringComparison.InvariantCultureIgnoreCase)).Count() > 0)
                {
                    Utilities.NotificationBoxHelper.OpenRestoreNotification($"Item already exists", "Click here to view restore items", "Notification");
                    return;
                }

                var target = await detailViewModel.LoadTargetDetails();

                var restoreItem = new Core.Restore.Models.RestoreItem(source, target);

                restoreViewModel.ItemsToRestoreViewModel.AddItem(restoreItem);

                // The count is read after the add, so it includes the new item. The same number
                // drives both the badge and the message.
                var count = restoreViewModel.ItemsToRestoreViewModel.RestoreItems.Count;

                Utilities.AppSideBarHelper.RestoreItem.BadgeText = count;

                // Clears the combo selection shown for this row.
                selectedItem.FilterSelectedIndex = -1;

                // With one item, the singular message is shown. For example, a count of 3 gives "3
                // items added in the restore list so far."
                if (count == 1)
                {
                    Utilities.NotificationBoxHelper.OpenRestoreNotification($"An item added in the restore list successfully.", "Click here to view restore list", "Notification");
                }
                else
                {
                    Utilities.NotificationBoxHelper.OpenRestoreNotification($"{count} items added in the restore list so far.", "Click here to view all of them", "Items to restore");
                }
            }
            catch (Exception ex)
            {
                // The user sees no notification on failure. Only the exception message is logged,
                // with Guid.Empty.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailView", "AddToRestore_Click", ex.Message);
            }
        }

        /// <summary>
        /// Set grid view columns based on the selected archive type
        /// </summary>
        /// <param name="type"></param>
        internal void SetColumnsViewAs(ListViewColumnGroupType type)
        {
            //avoid rebuilding same columns again and again
            if (columnType == type) return;
            columnType = type;

            // Snapshot rows get Name, Stats, Type and Size columns. Each cell template is looked
            // up by key in lstArchives' resources, and FindResource throws if a key is missing.
            if (type == ListViewColumnGroupType.ArchiveSnaps)
            {
                var gridView = new GridView();
                var col = new GridViewColumn();
                col.Header = "Name";
                col.CellTemplate = lstArchives.FindResource("NameColumnKey") as DataTemplate;
                gridView.Columns.Add(col);

                col = new GridViewColumn();
                col.Header = "Stats";
                col.CellTemplate = lstArchives.FindResource("StatsColumnKey") as DataTemplate;
                gridView.Columns.Add(col);

                col = new GridViewColumn();
                col.Header = "Type";
                col.CellTemplate = lstArchives.FindResource("ExtensionColumnKey") as DataTemplate;
                gridView.Columns.Add(col);

                col = new GridViewColumn();
                col.Header = "Size";
                col.CellTemplate = lstArchives.FindResource("SizeColumnKey") as DataTemplate;
                gridView.Columns.Add(col);

                // The new view must be assigned before sizing, because SetGridColumnWidth reads
                // the columns from lstArchives.View.
                lstArchives.View = gridView;
                SetGridColumnWidth();
            }
            else if (type == ListViewColumnGroupType.Teams)
            {
                // Teams content shows a single Messages column. With one column, the width split
                // gives that column the full usable width.
                var gridView = new GridView();
                var col = new GridViewColumn();
                col.Header = "Messages";
                col.CellTemplate = lstArchives.FindResource("TeamsMessageTemplate") as DataTemplate;
                gridView.Columns.Add(col);
                lstArchives.View = gridView;
                SetGridColumnWidth();

            }
            else
            {
                // Every other content type gets Name, Date Modified, Type and Size columns.
                var gridView = new GridView();
                var col = new GridViewColumn();
                col.Header = "Name";
                col.CellTemplate = lstArchives.FindResource("NameColumnKey") as DataTemplate;
                gridView.Columns.Add(col);

                var col1 = new GridViewColumn();
                col1.Header = "Date Modified";
                col1.CellTemplate = lstArchives.FindResource("DateModifiedColumnKey") as DataTemplate;
                gridView.Columns.Add(col1);

                var col2 = new GridViewColumn();
                col2.Header = "Type";
                col2.CellTemplate = lstArchives.FindResource("ExtensionColumnKey") as DataTemplate;
                gridView.Columns.Add(col2);

                var col3 = new GridViewColumn();
                col3.Header = "Size";
                col3.CellTemplate = lstArchives.FindResource("SizeColumnKey") as DataTemplate;
                gridView.Columns.Add(col3);

                lstArchives.View = gridView;
                SetGridColumnWidth();
            }
        }

        /// <summary>
        /// Set column witdth based on the ListView width
        /// </summary>
        private void SetGridColumnWidth()
        {
            // Any exception here is swallowed, so widths already set stay as they are.
            try
            {
                // Keeps 40 pixels clear of the list edge. Before layout, ActualWidth is 0, so the
                // width is not positive and sizing is skipped.
                var width = lstArchives.ActualWidth - 40;
                var gridView = lstArchives.View as GridView;
                if (width > 0 && gridView != null)
                {
                    int disabledCount = 0;
                    // The width is split into one share per column plus one extra share, and the
                    // first column takes two shares. For example, an ActualWidth of 540 gives 500
                    // usable pixels; with 4 columns x is 100, so Name gets 200 and the other three
                    // get 100 each.
                    double x = width / (gridView.Columns.Count + 1);
                    gridView.Columns[0].Width = x * 2;
                    for (int i = 1; i < gridView.Columns.Count; i++)
                    {
                        var column = gridView.Columns[i];
                        // Plain string headers are always sized. A GridViewColumnHeader is sized
                        // only when enabled; a disabled one keeps its current width and is
                        // counted.
                        if (column.Header is string)
                        {
                            column.Width = x;
                        }
                        else if ((column.Header as GridViewColumnHeader).IsEnabled)
                        {
                            column.Width = x;
                        }
                        else
                        {
                            disabledCount++;
                        }
                    }
                    // With two or more disabled headers, the first column widens to three shares
                    // and the last column gets two. In the 4-column example that is 300 and 200.
                    if (disabledCount >= 2)
                    {
                        gridView.Columns[0].Width = x * 3;

                        gridView.Columns[gridView.Columns.Count - 1].Width = x * 2;
                    }
                    else if (disabledCount == 1)
                    {
                        // With exactly one disabled header, only the first column widens, to three
                        // shares.
                        gridView.Columns[0].Width = x * 3;
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Actions are chosen by the selected item's text. Some texts are compared without regard
        /// to case, while "Version history", "Properties", "Open Source Location" and "Open
        /// Permissions" must match exactly.
        /// </summary>
        private async void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                var item = sender as ComboBox;
                var currentView = this.DataContext as ArchiveListViewModel;
                if (item.SelectedItem != null)
                {
                    var selectedItem = item.SelectedItem.ToString();
                    if (string.Equals(selectedItem, "Add this item to restore list", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // MenuItem_Click is not awaited, so this handler goes on and clears the
                        // combo while the restore add is still running.
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        MenuItem_Click(sender, e);
                    }
                    else if (string.Equals(selectedItem, "Export this item", StringComparison.InvariantCultureIgnoreCase))
                    {
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        var exportDlg = new Dialogs.ExportDialog();
                        ExportWindowViewModel exportWindow = null;
                        // Snapshot rows export from the explorer's Snap, and other rows export
                        // from the detail view model. For snapshots, IsListEnable is also turned
                        // off.
                        if (currentView.SelectedItem.ItemType == ArchiveListViewItemType.ArchiveSnap)
                        {
                            exportWindow = new ExportWindowViewModel(currentView.ExplorerViewModel.Snap, currentView.SelectedItem.Name);
                        }
                        else
                        {
                            exportWindow = new ExportWindowViewModel(currentView.ExplorerViewModel.DetailViewModel, currentView.SelectedItem.Name);
                        }
                        exportWindow.IsTeam = currentView.IsTeamTraversor;
                        if (currentView.SelectedItem.ItemType == ArchiveListViewItemType.ArchiveSnap)
                        {
                            exportWindow.IsListEnable = false;
                        }
                        var window = Application.Current.MainWindow as MainWindow;
                        // The owner is set to the main window before the modal ShowDialog call.
                        // ShowDialog blocks this handler until the dialog closes.
                        exportDlg.Owner = window;
                        exportDlg.Activate();
                        exportDlg.DataContext = exportWindow;
                        exportDlg.ShowDialog();
                    }
                    else if (selectedItem == "Version history")
                    {
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ShowVersionsCommand.Execute(currentView.ExplorerViewModel.DetailViewModel.CurrentItem);
                    }
                    else if (selectedItem == "Properties")
                    {
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ShowPropertiesCommand.Execute(currentView.ExplorerViewModel.DetailViewModel.CurrentItem);
                    }
                    else if (selectedItem == "Open Source Location")
                    {
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        // GetTypeAndUrl runs for both files and directories, but its Url is used
                        // only in the directory branch.
                        var cacheItem = await currentView.ExplorerViewModel.DetailViewModel.GetTypeAndUrl();
                        // For a file, a display form link is built from the item's "ID" property
                        // and the parent web's address.
                        if (!currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ItemCache.IsDirectory)
                        {
                            var props = await currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ItemCache.Properties;
                            var itemId = "0";
                            var updatedlink = string.Empty;
                            props.TryGetValue("ID", out itemId);
                            var uri = new Uri(currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ArchiveList.ParentWeb.Url);
                            var weburl = uri.GetLeftPart(UriPartial.Authority);
                            var updatedWebUrl = weburl + await currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ArchiveList.ServerRelativeUrl;
                            // Document libraries keep their display form under /Forms, while other
                            // lists have it at the list root. For example, ID 7 in "/sites/a/Docs"
                            // gives ".../sites/a/Docs/Forms/DispForm.aspx?ID=7".
                            if (currentView.ExplorerViewModel.DetailViewModel.CurrentItem.ArchiveList.BaseType == Pelvera.SharePoint.Core.SPBaseType.DocumentLibrary)
                                updatedlink = string.Format(updatedWebUrl + "/Forms/DispForm.aspx?ID=" + itemId);
                            else
                                updatedlink = string.Format(updatedWebUrl + "/DispForm.aspx?ID=" + itemId);
                            // The link is handed to the shell, which opens it with the default
                            // handler for URLs.
                            System.Diagnostics.Process.Start(updatedlink);
                        }
                        else
                        {
                            System.Diagnostics.Process.Start(cacheItem.Url);
                        }
                    }
                    else if (selectedItem == "Open Permissions")
                    {
                        currentView.SelectedItem.FilterSelectedIndex = -1;
                        // Toggles the permissions panel for the current detail item.
                        currentView.ExplorerViewModel.DetailViewModel.PermissionViewModel.TogglePermissionsPanelCommand.Execute(currentView.ExplorerViewModel.DetailViewModel.CurrentItem);
                    }
                    else if (string.Equals(selectedItem, "Open Snapshot", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Opening a snapshot runs the view model's open command.
                        // FilterSelectedIndex is not reset in this branch.
                        currentView.ItemOpenCommand.Execute(currentView.SelectedItem);
                    }
                    else if (string.Equals(selectedItem, "Open Archive Location", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Opens the snapshot's folder path through the shell.
                        System.Diagnostics.Process.Start(currentView.SelectedItem.Snap.SnapFolderPath);
                    }
                    else if (string.Equals(selectedItem, "View Activity Log", StringComparison.InvariantCultureIgnoreCase))
                    {
                        var activityPage = new ActivityLogPage();
                        ActivityLogPageViewModel activityViewModel = null;
                        {
                            //Initialize Sql
                            var DoneSql = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match 'Done' order by rowid Limit 50000";
                            // Completed and failed rows are read by separate queries. Each is
                            // ordered by rowid and capped at 50000 rows.
                            var FailureSql = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match 'Failed' order by rowid Limit 50000";
                            var snapshot = currentView.SelectedItem.Snap;
                            activityViewModel = new ActivityLogPageViewModel(snapshot, snapshot.SnapName, DoneSql, FailureSql, snapshot.ContainingRepo.Name, true);
                            // Previously loaded done items are cleared before the statistics load.
                            activityViewModel.ActivityViewerViewModel.ActivityDoneLogItems.Clear();

                            // The statistics are awaited before the page gets its DataContext, so
                            // the page is bound only after loading finishes.
                            await activityViewModel.GetArchiveJobStatistics;
                            activityPage.DataContext = activityViewModel;
                        }
                        // When the view has no ContentViewHost, the page is built but never shown.
                        this.ContentViewHost?.ShowInsideFlyout(activityPage);
                    }
                }
                // Clearing the selection raises SelectionChanged again with a null item, which the
                // null check skips. It also lets the same action be picked again.
                item.SelectedItem = null;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchivelistView", "ComboBox_SelectionChanged", ex.Message);

            }
        }

        /// <summary>
        /// The button's DataContext is the attachment model of its row. Process.Start opens the
        /// attachment path with its associated program.
        /// </summary>
        private void btnAttachment_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var button = sender as Button;
                var dataContext = button.DataContext as ChannelAttachmentItemModel;
                System.Diagnostics.Process.Start(dataContext.AttachmentPath);
            }
            catch (Exception ex)
            {
                // Failures such as a missing file or a file type with no associated program are
                // logged as "Attachment not supported".
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListView", "btnAttachment_Click", "Attachment not supported", ex.Message);
            }
        }

        /// <summary>
        /// Works the same way as btnAttachment_Click, but for attachments on channel replies, using
        /// ReplyAttachmentPath.
        /// </summary>
        private void btnReplyAttachment_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var button = sender as Button;
                var dataContext = button.DataContext as ChannelReplyAttachmentItemModel;
                System.Diagnostics.Process.Start(dataContext.ReplyAttachmentPath);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListView", "btnReplyAttachment_Click", "Reply Attchment not supported", ex.Message);
            }
        }
    }

}
