/*
 * Numeric entry box that blocks unwanted typed characters before they reach its text box and
 * passes each text change to a NumericUpDownViewModel found in DataContext. On load it copies the
 * application's ThemeBrush into its own resources.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for NumericUpDown.xaml
    /// </summary>
    public partial class NumericUpDown : UserControl
    {
        public NumericUpDown()
        {
            InitializeComponent();
        }
        
        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            this.Resources["ThemeBrush"] = Application.Current.Resources["ThemeBrush"];
        }

        private void TxtNumber_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {            
            if (!PreviewTextInput(e.Text))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Typed text reaches the view model's value through its text-changed command.
        /// </summary>
        private void TxtNumber_TextChanged(object sender, TextChangedEventArgs e)
        {
            (DataContext as Manager.ViewModel.NumericUpDownViewModel)?.TextBoxTextChangedCommand.Execute(null);
        }

        /// <summary>
        /// Returns true only when every character is a digit, '.' or '-'. "12.5" and "-3" pass,
        /// "1a" fails, and an empty string passes because nothing matches. Only the characters are
        /// checked, not their order.
        /// </summary>
        internal bool PreviewTextInput(string str)
        {
            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex("[^0-9.-]+");
            return !regex.IsMatch(str);
        }
    }
}
