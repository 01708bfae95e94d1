/*
 * Code-behind for the activity log view: a focused text box selects all its text, and both
 * collection view filters accept every item.
 */
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ActivityLogViewer.xaml
    /// </summary>
    public partial class ActivityLogViewer : ContentView
    {
        public ActivityLogViewer()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The cast assumes this handler is attached only to TextBox controls.
        /// </summary>
        void OnGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            ((System.Windows.Controls.TextBox)sender).SelectAll();
        }

        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
           
            
                e.Accepted = true;
            
            
        }

        private void CollectionViewSource_Filter_1(object sender, FilterEventArgs e)
        {
            e.Accepted = true;
        }
    }
}
