/*
 * Click handlers for the caption buttons in the main window's style. Each handler finds the Window
 * as the button's templated parent, then closes it, minimizes it or toggles it between normal and
 * maximized.
 */
using System.Windows;
using System.Windows.Controls;

namespace Manager.Resources
{
    public partial class MainWindowStyle : ResourceDictionary
    {
        public MainWindowStyle()
        {
            InitializeComponent();
        }

        private void closeApp_Click(object sender, RoutedEventArgs e)
        {
            // The cast throws if the button's templated parent is not a Window.
            Window window = (Window)((FrameworkElement)sender).TemplatedParent;
            window.Close();
        }

        private void maximizeApp_Click(object sender, RoutedEventArgs e)
        {
            Window window = (Window)((FrameworkElement)sender).TemplatedParent;
            // Only Normal goes to Maximized; Maximized and Minimized both go back to Normal.
            if (window.WindowState == WindowState.Normal)
            {
                window.WindowState = WindowState.Maximized;
            }
            else
            {
                window.WindowState = WindowState.Normal;
            }
        }

        private void minimizeApp_Click(object sender, RoutedEventArgs e)
        {
            Window window = (Window)((FrameworkElement)sender).TemplatedParent;
            window.WindowState = WindowState.Minimized;
        }
    }
}
