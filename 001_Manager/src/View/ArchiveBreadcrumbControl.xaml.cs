/*
 * Code-behind for the breadcrumb user control, whose constructor loads its XAML-defined layout.
 * The border, image and previous/next handlers declared here have empty bodies, so raising them
 * changes no state in this class.
 */
using System.Security.Policy;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Core.Utilities;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchiveBreadcrumbControl.xaml
    /// </summary>
    public partial class ArchiveBreadcrumbControl : UserControl
    {
        public ArchiveBreadcrumbControl()
        {
            // Builds the element tree from the XAML; named elements from the markup cannot be used
            // until this has run.
            this.InitializeComponent();
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            
        }

        private void NextBreadCrumb(object sender, RoutedEventArgs e)
        {
            
        }

        private void PreviousBreadCrumb(object sender, RoutedEventArgs e)
        {
            
        }

        private void Image_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            
        }
    }
}
