/*
 * Loads the domain mapping markup. The selection, click, text-changed and mouse-up handlers it
 * wires up all have empty bodies, so those events run no code-behind logic.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for DomainMappingView.xaml
    /// </summary>
    public partial class DomainMappingView : UserControl
    {
        public DomainMappingView()
        {
            InitializeComponent();
        }

        private void DomainListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {

        }

        private void BuddyEmail_TextChanged(object sender, TextChangedEventArgs e)
        {

        }

        private void actionParent_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {

        }
    }
}
