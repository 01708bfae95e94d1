/*
 * Shows the activity log for a finished archive or restore job once the page loads. The page's
 * view model, taken from DataContext, is set to the Done tab and its activity index is started.
 * The page then finds the job's index database file, counts the Done and Failed entries and loads
 * up to 50000 Done rows, in that order and off the UI thread. Archive jobs read the
 * archive_activity table and filter on its status column, while restore jobs read restore_activity
 * and filter on Remarks. Any failure is logged, and the base load handler runs afterwards in every
 * case.
 */
using Core;
using Manager.Dialogs;
using Manager.ViewModel;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using System.Windows.Shapes;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for ActivityLogPage.xaml
    /// </summary>
    public partial class ActivityLogPage : ContentPage
    {
        /// <summary>
        /// Each page instance gets a fresh Guid, which is passed to ContentPage.
        /// </summary>
        public ActivityLogPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        protected override async void OnPageLoaded()
        {
            try
            {
                // If DataContext is not this view model, the cast gives null and the next line
                // throws; the catch below logs that error.
                var viewModel = this.DataContext as ActivityLogPageViewModel;
                viewModel.SelectedtabItem = "Done";
                await viewModel.CommenceActivityIndexAsync();
                viewModel.ChangeUIButtonsEnabled(false, false, true, true);

                if (viewModel.IsArchiveJob)
                {
                    // The archive index path is ArchiveActivityIndexFolder\Title\SnapName plus the
                    // archive crawler's index file name, so Title and Snap must be set before this
                    // runs.
                    var archiveActivityIndexFilePath = System.IO.Path.Combine(System.IO.Path.Combine(Product.ArchiveActivityIndexFolder, viewModel.Title), viewModel.Snap.SnapName);
                    archiveActivityIndexFilePath = System.IO.Path.Combine(archiveActivityIndexFilePath, Core.Activity.ArchiveActivityCrawler.INDEXDB_FILE_NAME);

                    string doneQuery = "SELECT Count(*) as Count FROM archive_activity where status match 'Done'";
                    string failedQuery = "SELECT Count(*) as Count FROM archive_activity where status match 'Failed'";
                    string archiveDoneQuery = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match 'Done' order by rowid Limit 50000";

                    // Counts are fetched before rows are loaded, and each step is awaited, so the
                    // two run one after the other off the UI thread.
                    await Task.Run(() => viewModel.GetRecordCount(doneQuery, failedQuery, archiveActivityIndexFilePath));
                    await Task.Run(() => viewModel.LoadArchiveActivityLogAsync(archiveDoneQuery));
                }
                else
                {
                    // Keeps the last path segment: "C:\snaps\S1" gives "S1".
                    string snapItem = System.IO.Path.GetFileName(viewModel.SnapPath);
                    // The restore index path is RestoreActivityIndexFolder\<last segment of
                    // SnapPath> plus the restore crawler's index file name.
                    var restoreActivityIndexFilePath = System.IO.Path.Combine(Core.Product.RestoreActivityIndexFolder, snapItem);
                    restoreActivityIndexFilePath = System.IO.Path.Combine(restoreActivityIndexFilePath, Core.Activity.RestoreActivityCrawler.INDEXDB_FILE_NAME);

                    string doneQuery = "SELECT Count(*) as Count FROM restore_activity where Remarks match 'Done'";
                    string failedQuery = "SELECT Count(*) as Count FROM restore_activity where Remarks match 'Failed'";
                    string restoreDoneQuery = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match 'Done' Limit 50000";

                    await Task.Run(() => viewModel.GetRecordCount(doneQuery, failedQuery, restoreActivityIndexFilePath));
                    await Task.Run(() => viewModel.LoadRestoreActivityLogAsync(restoreDoneQuery));
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, "ActivityLogPage", "OnPageLoaded", ex.Message);
            }
            finally
            {
                // Runs whether or not loading failed, so the base page's load steps are never
                // skipped.
                base.OnPageLoaded();
            }
        }

        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        private void PageTitle_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Goes back in the main window's frame only when that frame has history; otherwise the
            // click does nothing.
            NavigationService ns = (Application.Current.MainWindow as MainWindow).mainFrame.NavigationService;
            if (ns.CanGoBack)
            {
                ns.GoBack();
            }
        }

        private void TogglePageExpansion_Click(object sender, RoutedEventArgs e)
        {
            ((sender as Button).Content as ActionButtonViewModel).GeometryData = this.TogglePageExpansion();
        }
    }
}
