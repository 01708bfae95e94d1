/*
 * Lists snapshots and opens further views from them. A double-click on a snapshot's border opens
 * an archive explorer for that snapshot inside a flyout. The export button shows a modal export
 * dialog owned by the main window. The toggle and close buttons use the base page's expansion and
 * cancel helpers.
 */
namespace Manager.Pages
{
    using Manager.Dialogs;
    using Manager.ViewModel;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    public partial class SnapshotsPage : ContentPage
    {
        public SnapshotsPage() : base(default(System.Guid))
        {
            InitializeComponent();
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Only a double-click reacts; single clicks do nothing here.
            if (e.ClickCount == 2)
            {
                if (IsPageRenderedInsideFlyout)
                {
                    // The returned geometry is discarded because no button icon is updated on this
                    // path.
                    _ = TogglePageExpansion();
                }

                var context = (sender as Border).DataContext as SnapViewModel;
                var archExpPage = new ArchiveExplorerPage();

                // The explorer page is created first because its own PageViewService goes into the
                // view model, together with the snapshot's containing repository and the clicked
                // snapshot view model.
                archExpPage.DataContext = new ArchiveExplorerPageViewModel(context.Snap.ContainingRepo,context, archExpPage.PageViewService);

                ShowInsideFlyout(archExpPage);
            }
        }


        private void ToggleButton_Click(object sender, RoutedEventArgs e)
        {
            (((sender) as Button).Content as ActionButtonViewModel).GeometryData = TogglePageExpansion();
        }

        private void Button_Click(object sender, RoutedEventArgs e) => CancelFlyoutOrPage();

        private void Export_Click(object sender, RoutedEventArgs e)
        {
            var context = (sender as Button).DataContext as SnapViewModel;
            var dialog = new ExportDialog();
            var viewmodel = new ExportWindowViewModel(context.Snap,"");
            var mainWindow = Application.Current.MainWindow as MainWindow;

            // Owner is set before ShowDialog so the modal dialog is tied to the main window.
            dialog.Owner = mainWindow;
            dialog.Activate();

            dialog.DataContext = viewmodel;

            dialog.ShowDialog();
        }
    }
}
