/*
 * Hosts the job window. Depending on the static Core.Startup._isRestoreJob flag, it shows either
 * the archive or the restore summary page in a frame, and it handles the custom minimize, maximize
 * and end-task buttons. Each constructor stores only one view model and leaves the other null. The
 * flag and the chosen constructor must therefore agree, or the page gets a null data context. The
 * resize border thickness is swapped each time the window state changes.
 */
using System.Windows;
using Core.Pages;
using Core.ViewModel;
using Pelvera.SharePoint.Core;

namespace Core
{
    public partial class MainWindow : Window
    {
        private readonly ArchiveSummaryPageViewModel _archiveSumaryViewModel;
        private readonly RestoreSummaryPageViewModel _restoreSummaryViewModel;

        /// <summary>
        /// Applied while maximized. The 1.0 value on the next line is used in every other state,
        /// including minimized.
        /// </summary>
        private readonly Thickness _borderNormal = new Thickness(5.0);
        private readonly Thickness _borderZero = new Thickness(1.0);

        /// <summary>
        /// The 1.0 default matches the non-maximized thickness, so the border has that value before
        /// the first StateChanged fires.
        /// </summary>
        public static readonly DependencyProperty ResizeBorderThicknessProperty =
            DependencyProperty.Register(nameof(ResizeBorderThickness), typeof(Thickness),
                typeof(MainWindow), new PropertyMetadata(new Thickness(1.0)));

        public MainWindow(ArchiveSummaryPageViewModel archiveSumaryViewModel)
        {
            _archiveSumaryViewModel = archiveSumaryViewModel;
            InitializeComponent();
        }

        public MainWindow(RestoreSummaryPageViewModel restoreSummaryViewModel)
        {
            _restoreSummaryViewModel = restoreSummaryViewModel;
            InitializeComponent();
        }

         private void MainWindow_Loaded(object sender, RoutedEventArgs e)
         { 
            // Publishes this window as the parent window for ClientApplicationContext before any
            // page is shown.
            ClientApplicationContext.ParentWindowXaml = this;

            if (Startup._isRestoreJob)
            {
                this.Title = "Restore Job";
                RestoreSummaryPage mainPage = new RestoreSummaryPage();
                mainPage.DataContext =_restoreSummaryViewModel;
                this.PageFrame.NavigationService.Navigate(mainPage);
            }
            else
            {
                this.Title = "Archive Job" + " - " + Product.ArchiveName;
                ArchiveSummaryPage mainPage = new ArchiveSummaryPage();
                mainPage.DataContext = _archiveSumaryViewModel;
                this.PageFrame.NavigationService.Navigate(mainPage);
            }


         }

        private void MinimizeButton_Click ( object sender, RoutedEventArgs e )
        {
            WindowState = WindowState.Minimized;
        }

        private void EndTaskButton_Click(object sender, RoutedEventArgs e)        
        {
            // Only one view model is non-null, depending on which constructor built the window.
            // This handler just makes the end-task panel visible and does nothing else to the job.
            if (_archiveSumaryViewModel != null)
            {
                _archiveSumaryViewModel.EndTaskPanelVisibility = Visibility.Visible;                
            }
            else if (_restoreSummaryViewModel != null)
            {
                _restoreSummaryViewModel.EndTaskPanelVisibility = Visibility.Visible;
            }
            
        }

        private void ToggleMaximize_Click ( object sender, RoutedEventArgs e )
        {
            // A minimized window also falls to the else branch and goes back to Normal.
            if ( WindowState == WindowState.Normal )
                WindowState = WindowState.Maximized;
            else
                WindowState = WindowState.Normal;
        }

        public Thickness ResizeBorderThickness
        {
            get { return ( Thickness )GetValue( ResizeBorderThicknessProperty ); }
            set { SetValue( ResizeBorderThicknessProperty, value ); }
        }

        private void MainWindow_StateChanged ( object sender, System.EventArgs e )
        {
            if ( WindowState == WindowState.Maximized )
                ResizeBorderThickness = _borderNormal;
            else
                ResizeBorderThickness = _borderZero;
        }
    }
}
