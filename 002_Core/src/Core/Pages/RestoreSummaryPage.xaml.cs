/*
 * Code-behind for a page with the same locking behaviour as the archive summary page. Ending a
 * task disables the main window's end-task, minimize, maximize and restore buttons and this page's
 * EndTask button behind a busy overlay, and the exception handler restores them. Cancelling goes
 * through the shared job handler. Failures in the two toggle handlers are written to ErrorLogger
 * and swallowed rather than rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Diagnostics2;

namespace Core.Pages
{
    public partial class RestoreSummaryPage : Page
    {
        public RestoreSummaryPage()
        {
            InitializeComponent();
        }

        private void EndTask_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MainWindow mw = Application.Current.MainWindow as MainWindow;
                mw.EndTaskButton.IsEnabled = false;
                mw.MinimizeButton.IsEnabled = false;
                mw.MaximizeButton.IsEnabled = false;
                mw.RestoreButton.IsEnabled = false;

                EndTaskButton.IsEnabled = false;

                BusyOverlay.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                // Logged with an empty Guid, and the click then returns with the UI left in
                // whatever state it had reached.
                ErrorLogger.CreateInstance().WriteError(Guid.Empty, "RestoreSummaryPage", "EndTask_Click", ex.Message);
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Cancel is requested first; the overlay is then hidden and the progress text
            // replaced, with EndTask left disabled.
            Product.jobHandler.Cancel();

            BusyOverlay.Visibility = Visibility.Collapsed;
            EndTaskButton.IsEnabled = false;
            ProgressText.Visibility = Visibility.Collapsed;
            CancelStatusText.Visibility = Visibility.Visible;
            CancelStatusText.Text = "Cancelling. . .";
            return;
        }

        private void btneexception_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MainWindow mw = Application.Current.MainWindow as MainWindow;

                mw.EndTaskButton.IsEnabled = true;
                mw.MinimizeButton.IsEnabled = true;
                mw.MaximizeButton.IsEnabled = true;
                mw.RestoreButton.IsEnabled = true;

                EndTaskButton.IsEnabled = true;

                BusyOverlay.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                ErrorLogger.CreateInstance().WriteError(Guid.Empty, "RestoreSummaryPage", "btnCancel_Click", ex.Message);
            }
        }
    }
}
