/*
 * Code-behind for a repository's snapshot list that sends user actions to pages and dialogs. A
 * mouse-down on a snapshot's combo box sets IsComboBoxUserClicked, so the button click that
 * follows fills the action menu instead of opening the explorer, while a plain click opens the
 * archive explorer in the flyout. Choosing a menu entry runs Snap_Action_Dropdown on the UI
 * dispatcher. It matches the entry by its label text and opens the export dialog, the snapshot
 * folder, the activity log or the explorer. Pages are shown through ContentViewHost, which may be
 * null.
 */
using Core.Archive;
using Core.Archive.Models;
using Manager.Dialogs;
using Manager.Pages;
using Manager.Utilities;
using Manager.ViewModel;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace Manager.View
{
    public partial class ArchiveRepoActionView : ContentView
    {
        /// <summary>
        /// Set by EmailCombobox_MouseDown when a click opens the combo box, then read and cleared
        /// by Button_Click, so one click on the combo box does not also open the explorer.
        /// </summary>
        private bool IsComboBoxUserClicked = false;
        public ArchiveRepoActionView()
        {
            this.InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // On a plain click the view's DataContext supplies the repository and the button's
                // CommandParameter supplies the snapshot, and both seed a new explorer page shown
                // in the flyout.
                if (IsComboBoxUserClicked == false)
                {
                    var repoItem = DataContext as ArchiveRepoActionViewModel;
                    var actionItem = (sender as Button)?.CommandParameter as SnapViewModel;
                    ArchiveExplorerPage archiveExplorerPage = new ArchiveExplorerPage();
                    archiveExplorerPage.DataContext = new ArchiveExplorerPageViewModel(repoItem.Repo, actionItem, archiveExplorerPage.PageViewService);
                    ContentViewHost?.ShowInsideFlyout(archiveExplorerPage);
                }
                else
                {
                    // Clear the flag first so the next click is handled as a plain click again.
                    this.IsComboBoxUserClicked = false;

                    var snapVM = (sender as Button)?.CommandParameter as SnapViewModel;
                    // The menu is rebuilt here, and these four labels must match the strings
                    // compared in Snap_Action_Dropdown, or choosing the entry does nothing.
                    snapVM.PropertyCollection.Clear();

                    if (snapVM.PropertyCollection.Count() == 0)
                    {
                        snapVM.PropertyCollection.Add("Open Archive Explorer");
                        snapVM.PropertyCollection.Add("Open Archive Location");
                        snapVM.PropertyCollection.Add("Export This Item");
                        snapVM.PropertyCollection.Add("View Activity Log");
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ArchiveRepoActionView), nameof(Button_Click), ex.Message);
                // The flag is also reset on failure, so a failed click does not leave later clicks
                // routed to the menu branch.
                this.IsComboBoxUserClicked = false;
            }
        }

        private void SubmitError_Click(object sender, RoutedEventArgs e)
        {
            // The explorer opens for the whole repository here, with no snapshot chosen, using the
            // repository held by the button's SnapsViewModel.
            var repo = ((sender as Button).DataContext as SnapsViewModel).Repo;
            ArchiveExplorerPage archiveExplorerPage = new ArchiveExplorerPage();
            archiveExplorerPage.DataContext = new ArchiveExplorerPageViewModel(repo, archiveExplorerPage.PageViewService);
            ContentViewHost?.ShowInsideFlyout(archiveExplorerPage);
        }

        private async void Snap_Action_Dropdown(object sender, SelectionChangedEventArgs e)
        {
            await Task.Run(async () =>
            {
                // The combo box, the dialogs and the flyout host must be touched on the UI thread,
                // so the body is sent back through the application dispatcher.
                await Application.Current.Dispatcher.BeginInvoke(new Action(async () =>
                {
                    this.IsComboBoxUserClicked = false;
                    var cmbSender = sender as ComboBox;
                    var senderParent = (sender as ComboBox)?.DataContext;
                    var snapmodel = senderParent as SnapViewModel;

                    // A cleared selection raises this event with no item, and the handler ends
                    // here.
                    if (cmbSender.SelectedItem == null)
                        return;
                    if (cmbSender.SelectedItem.ToString() == "Export This Item")
                    {
                        // Each branch resets the snapshot's FilterSelectedIndex to -1 and closes
                        // the drop-down before it acts.
                        snapmodel.FilterSelectedIndex = -1;
                        cmbSender.IsDropDownOpen = false;
                        ExportDialog exportDialog = new ExportDialog();
                        ExportWindowViewModel exportWindowViewModel = null;
                        ArchiveSnap snap = snapmodel.Snap;
                        string repoName = snapmodel.Name.ToString();
                        exportWindowViewModel = new ExportWindowViewModel(snap, repoName);
                        MainWindow w = Application.Current.MainWindow as MainWindow;
                        exportDialog.Owner = w;
                        exportDialog.Activate();
                        exportDialog.DataContext = exportWindowViewModel;
                        // ShowDialog blocks until the export dialog closes, and the main window
                        // owns the dialog so it stays in front of it.
                        exportDialog.ShowDialog();
                    }
                    else if (cmbSender.SelectedItem.ToString() == "Open Archive Location")
                    {
                        snapmodel.FilterSelectedIndex = -1;
                        cmbSender.IsDropDownOpen = false;
                        // Opens the snapshot's folder path with the shell's default handler.
                        System.Diagnostics.Process.Start(snapmodel.Snap.SnapFolderPath);
                    }
                    else if (cmbSender.SelectedItem.ToString() == "View Activity Log")
                    {
                        var repoItem = this.DataContext as ArchiveRepoActionViewModel;
                        snapmodel.FilterSelectedIndex = -1;
                        snapmodel.IsArchiveLogViewer = true;

                        // The progress bar stays on while the job statistics are awaited, and it
                        // is turned off only after the log page is handed to the flyout.
                        snapmodel.ShowProgressBar = true;
                        cmbSender.IsDropDownOpen = false;
                        ActivityLogPage activityLogPage = new ActivityLogPage();
                        // The two queries differ only in the Status they match, Done or Failed,
                        // and each returns at most 50000 rows in rowid order.
                        string doneQuery = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match 'Done' order by rowid Limit 50000";
                        string failQuery = @"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match 'Failed' order by rowid Limit 50000";
                        var activityLogPageViewModel = new ActivityLogPageViewModel(snapmodel.Snap, snapmodel.Name.ToString(), doneQuery, failQuery, repoItem.Repo.Name, true);
                        activityLogPageViewModel.ActivityViewerViewModel.ActivityDoneLogItems.Clear();
                        await activityLogPageViewModel.GetArchiveJobStatistics;
                        activityLogPage.DataContext = activityLogPageViewModel;

                        ContentViewHost?.ShowInsideFlyout(activityLogPage);

                        snapmodel.ShowProgressBar = false;
                        snapmodel.IsArchiveLogViewer = false;
                        activityLogPage = null;
                        activityLogPageViewModel = null;
                    }
                    else if (cmbSender.SelectedItem.ToString() == "Open Archive Explorer")
                    {
                        snapmodel.FilterSelectedIndex = -1;
                        cmbSender.IsDropDownOpen = false;
                        var repoItem = this.DataContext as ArchiveRepoActionViewModel;
                        ArchiveExplorerPage archiveExplorerPage = new ArchiveExplorerPage();
                        archiveExplorerPage.DataContext = new ArchiveExplorerPageViewModel(repoItem.Repo, snapmodel, archiveExplorerPage.PageViewService);
                        ContentViewHost?.ShowInsideFlyout(archiveExplorerPage);
                    }
                }));
            });
        }

        /// <summary>
        /// This runs before the click completes. If the drop-down was already open, this click
        /// closes it, so the flag stays false and the click is handled as a plain click.
        /// </summary>
        private void EmailCombobox_MouseDown(object sender, MouseButtonEventArgs e)
        {
            var combobox = sender as ComboBox;
            if (combobox.IsDropDownOpen)
            {
                this.IsComboBoxUserClicked = false;
                return;
            }
            this.IsComboBoxUserClicked = true;
        }
    }
}
