using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchivePropertiesView.xaml
    /// </summary>
    public partial class ArchivePropertiesView : UserControl
    {
        /// <summary>
        /// This constructor only loads the XAML.
        /// </summary>
        public ArchivePropertiesView()
        {
            InitializeComponent();
        }
    }
}
