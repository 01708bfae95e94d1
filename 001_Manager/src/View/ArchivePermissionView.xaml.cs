using System.Windows.Controls;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchivePermissionView.xaml
    /// </summary>
    public partial class ArchivePermissionView : UserControl
    {
        /// <summary>
        /// This constructor only loads the XAML.
        /// </summary>
        public ArchivePermissionView()
        {
            InitializeComponent();
        }
    }
}
