using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for SearchListView.xaml
    /// </summary>
    public partial class SearchListView : UserControl
    {
        public SearchListView()
        {
            // Builds the results ListView declared in the XAML.
            InitializeComponent();
        }
    }
}
