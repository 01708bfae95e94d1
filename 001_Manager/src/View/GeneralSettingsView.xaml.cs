/*
 * Loads the general settings markup. The handler for text changes in the time box has an empty
 * body, so it adds no behaviour.
 */
using System.Windows;
using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for GeneralSettingsView.xaml
    /// </summary>
    public partial class GeneralSettingsView : UserControl
    {
        public GeneralSettingsView()
        {
            InitializeComponent();
        }

        private void TimeIntegerBox_TextChanged(object sender, TextChangedEventArgs e)
        {

        }
    }
}
