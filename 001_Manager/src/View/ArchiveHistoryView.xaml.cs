/*
 * Code-behind for the archive history user control; its constructor only loads the XAML-defined
 * layout, with no further logic here.
 */
using System.Windows;
using System.Windows.Controls;
using Manager.ViewModel;
using Manager.Utilities;
namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ArchiveHistoryView.xaml
    /// </summary>
    public partial class ArchiveHistoryView : UserControl
    {
        public ArchiveHistoryView()
        {
            InitializeComponent();
        }
    }
}
