/*
 * A window that only loads its XAML layout and closes when the OK handler runs. It sets no dialog
 * result of its own.
 */
using System.Windows;
using System.Web.UI;

namespace Manager.Dialogs
{
    /// <summary>
    /// Interaction logic for ExportDialog.xaml
    /// </summary>
    public partial class ExportDialog : Window
    {
        #region Constructor
        public ExportDialog()
        {
            InitializeComponent();
        }
        #endregion

        #region Event Handlers
        private void CmdOk_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        #endregion
    }
}
