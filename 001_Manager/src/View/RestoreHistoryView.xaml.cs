/*
 * Code-behind for the restore history list, where each row's menu can open the restore log folder
 * or load that restore's activity log into a flyout hosted by ContentViewHost. A shared option
 * flag, set when a combo box is pressed, decides whether ActivityLog_Click opens the log page or
 * resets the row's menu entries. Both log paths build the same pair of queries and await
 * GetRestoreJobStatistics on a new ActivityLogPageViewModel. Only then do they assign it as the
 * page's DataContext and show the page.
 */
using Core;
using Manager.Pages;
using Manager.ViewModel;
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for RestoreHistoryView.xaml
    /// </summary>
    public partial class RestoreHistoryView : ContentView
    {
        /// <summary>
        /// True when the last press on a combo box found its drop-down closed. ActivityLog_Click
        /// and the filter handler reset it to false.
        /// </summary>
        private bool option;
        public RestoreHistoryView()
        {
            InitializeComponent();
        }

        private async void ActivityLog_Click(object sender, RoutedEventArgs e)
        {
            var button = (sender as Button)?.CommandParameter;

            var item = button as RestoreHistoryItemViewModel;

            // When option is false the click opens the activity log; otherwise it only clears the
            // flag and rebuilds the two menu entries.
            if (!option)
            {
                item.IsRestoreLogViewer = true;
                item.ShowProgressBar = true;
                // Both queries use MATCH on the Remarks column of restore_activity, one for 'Done'
                // and one for 'Failed', and each is capped at 50000 rows.
                string sqlDone = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match 'Done' Limit 50000";
                string sqlFailed = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match 'Failed' Limit 50000";

                ActivityLogPage logPage = new ActivityLogPage();

                ActivityLogPageViewModel viewModel = new ActivityLogPageViewModel(item.Path, item.Name.ToString(), sqlDone, sqlFailed, false);

                // The page gets its DataContext and is shown only after the statistics task
                // completes, so IsRestoreLogViewer and ShowProgressBar stay true for the whole
                // load.
                await viewModel.GetRestoreJobStatistics;
                logPage.DataContext = viewModel;
                this.ContentViewHost?.ShowInsideFlyout(logPage);

                item.IsRestoreLogViewer = false;
                item.ShowProgressBar = false;

                logPage = null;
                viewModel = null;
            }
            else
            {
                option = false;
                // Clearing first leaves the count at zero, so the list ends up holding exactly
                // "Open Restore Logs" and "View Activity Log". FilterList_SelectionChanged
                // compares against those same strings.
                item.PropertyCollection.Clear();
                if (item.PropertyCollection.Count() == 0)
                {
                    item.PropertyCollection.Add("Open Restore Logs");
                    item.PropertyCollection.Add("View Activity Log");
                }
            }
        }

        private void H_Click(object sender, RoutedEventArgs e)
        {
            Process.Start(Product.RestoreFolder);
        }

        private void ComboBox_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var comboBox = sender as ComboBox;
            // The drop-down state is read before the press is handled: a press on a closed
            // drop-down sets option to true, and a press on an open one sets it to false.
            if (comboBox.IsDropDownOpen)
            {
                option = false;
            }
            else
            {
                option = true;
            }

        }

        private async void FilterList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // Deferred through the dispatcher so selection handling finishes first. The task
                // returned by the async lambda is awaited, so this catch also covers exceptions
                // thrown after its first await.
                await await Application.Current.Dispatcher.InvokeAsync((Func<Task>)(async () =>
                {
                    // Any selection clears option, so the next ActivityLog_Click opens the log
                    // page.
                    option = false;
                    var comboBox = sender as ComboBox;
                    var context = (sender as ComboBox)?.DataContext;
                    var item = context as RestoreHistoryItemViewModel;
                    // If resetting FilterSelectedIndex clears the combo box selection, this
                    // handler runs again with SelectedItem null and does nothing.
                    if (comboBox.SelectedItem != null)
                    {

                        if (comboBox.SelectedItem.ToString() == "Open Restore Logs")
                        {
                            item.FilterSelectedIndex = -1;
                            comboBox.IsDropDownOpen = false;
                            Process.Start(item.Path);

                        }
                        else if (comboBox.SelectedItem.ToString() == "View Activity Log")
                        {
                            item.FilterSelectedIndex = -1;
                            comboBox.IsDropDownOpen = false;
                            item.IsRestoreLogViewer = true;
                            item.ShowProgressBar = true;

                            string sqlDone = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match 'Done' Limit 50000";
                            string sqlFailed = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match 'Failed' Limit 50000";

                            ActivityLogPage logPage = new ActivityLogPage();
                            ActivityLogPageViewModel viewModel = new ActivityLogPageViewModel(item.Path, item.Name.ToString(), sqlDone, sqlFailed, false);

                            // Done log items are cleared before the statistics are awaited; the
                            // ActivityLog_Click path does not do this.
                            viewModel.ActivityViewerViewModel.ActivityDoneLogItems.Clear();
                            await viewModel.GetRestoreJobStatistics;


                            logPage.DataContext = viewModel;
                            this.ContentViewHost?.ShowInsideFlyout(logPage);


                            item.IsRestoreLogViewer = false;
                            item.ShowProgressBar = false;
                            logPage = null;
                            viewModel = null;
                        }
                    }
                }));
            }
            catch (Exception ex)
            {
                // Failures in the deferred work are logged with an empty Guid and are not
                // rethrown.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "RestoreHistoryView", "FilterList_SelectionChanged", new string[] { ex.Message });
            }
        }
    }
}
