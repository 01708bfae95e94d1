using System.Windows;
using System.Windows.Controls;
using Manager.ViewModel;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ThresholdSettingsView.xaml
    /// </summary>
    public partial class ThresholdSettingsView : UserControl
    {
        public ThresholdSettingsView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The view model reads the repository's threshold settings when the view is shown.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as ThresholdSettingsViewModel)?.LoadCommand.Execute(null);
        }
    }
}
