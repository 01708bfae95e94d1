/*
 * Overlay that hosts one ContentPage in a frame. OpenPage records the page, flags it as rendered
 * inside the flyout, navigates the frame to it and shows the overlay. Close clears that flag,
 * navigates to a blank page and collapses the overlay. Journal entries are removed in both cases,
 * and back navigation is cancelled, so the frame never returns to an earlier page.
 */
using Manager.Dialogs;
using Manager.Pages;
using Manager.Utilities;
using Manager.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
namespace Manager.View
{
    /// <summary>
    /// Interaction logic for FlyoutControl.xaml
    /// </summary>
    public partial class FlyoutControl : ContentControl
    {
        private ContentPage pageContext;
        private readonly Page navPageBlank;
        public FlyoutControl()
        {
            InitializeComponent();
            this.navPageBlank = new Page();
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.Close();
        }

        public void OpenPage(ContentPage page)
        {
            this.RemoveBackEntry();
            this.pageContext = page;
            page.IsPageRenderedInsideFlyout = true;
            this.FlyoutFrame.Navigate(page);
            this.Visibility = Visibility.Visible;
        }

        public void Close()
        {
            this.pageContext.IsPageRenderedInsideFlyout = false;
            // Navigating to the blank page takes the closed page out of the frame.
            FlyoutFrame.Navigate(navPageBlank);
            this.RemoveBackEntry();
            this.Visibility = Visibility.Collapsed;
        }
        private void RemoveBackEntry()
        {
            // RemoveBackEntry returns null once the back stack is empty, and that ends the loop.
            if (FlyoutFrame.CanGoBack || FlyoutFrame.CanGoForward)
            {
                JournalEntry lastEntry = null;
                do
                {
                    lastEntry = this.FlyoutFrame.RemoveBackEntry();
                }
                while (lastEntry != null);
            }
        }

        public NavigationService NavigationService
        {
            get
            {
                return this.FlyoutFrame.NavigationService;
            }
        }

        public ContentPage CurrentPage
        {
            get
            {
                return this.pageContext;
            }
        }
        private void OnToggleExpander_Click(object sender, RoutedEventArgs e)
        {
            // The page toggles its own expansion and returns the new icon geometry, which is
            // copied onto the expander button's view model.
            var geometryData = this.pageContext.TogglePageExpansion();
            if (this.pageContext.ToggleExpanderButton != null)
            {
                var expanderControl = this.pageContext.ToggleExpanderButton.Content as ActionButtonViewModel;
                expanderControl.GeometryData = geometryData;
            }
        }

        private void FlyoutFrame_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            if (e.NavigationMode == NavigationMode.Back)
            {
                // Cancelling back navigations keeps the frame on the current page.
                e.Cancel = true;
                return;
            }
        }
    }
}
