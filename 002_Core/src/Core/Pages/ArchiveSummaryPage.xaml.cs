/*
 * Code-behind for a page that locks the main window while a task ends. EndTask_Click disables the
 * window's end-task, minimize, maximize and restore buttons and this page's EndTask button, then
 * shows the busy overlay, and btneexception_Click undoes all of that. btnCancel_Click asks the
 * shared job handler to cancel and swaps the progress text for a cancelling status.
 */
using System.Windows;
using System.Windows.Controls;

namespace Core.Pages
{
    public partial class ArchiveSummaryPage : Page
    {
        public ArchiveSummaryPage()
        {
            InitializeComponent();
        }

        private void EndTask_Click(object sender, RoutedEventArgs e)
        {
            // Assumes the main window is a MainWindow; otherwise mw is null and the next line
            // throws.
            MainWindow mw = Application.Current.MainWindow as MainWindow;
            mw.EndTaskButton.IsEnabled = false;
            mw.MinimizeButton.IsEnabled = false;
            mw.MaximizeButton.IsEnabled = false;
            mw.RestoreButton.IsEnabled = false;

            EndTaskButton.IsEnabled = false;

            BusyOverlay.Visibility = Visibility.Visible;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Product.jobHandler.Cancel();

            BusyOverlay.Visibility = Visibility.Collapsed;
            EndTaskButton.IsEnabled = false;
            ProgressText.Visibility = Visibility.Collapsed;
            CancelStatusText.Visibility = Visibility.Visible;
            CancelStatusText.Text = "Cancelling. . .";
        }

        private void btneexception_Click(object sender, RoutedEventArgs e)
        {
            MainWindow mw = Application.Current.MainWindow as MainWindow;
            mw.EndTaskButton.IsEnabled = true;
            mw.MinimizeButton.IsEnabled = true;
            mw.MaximizeButton.IsEnabled = true;
            mw.RestoreButton.IsEnabled = true;

            EndTaskButton.IsEnabled = true;

            BusyOverlay.Visibility = Visibility.Collapsed;
        }
    }
}
