/*
 * Code-behind for a credential window. It loads its XAML and pushes each password edit into the
 * NetworkCredentialDialogViewModel held as DataContext. Both OK and Cancel close it without
 * setting a dialog result.
 */
using System.Windows;
using System.Windows.Input;
using System.Web.UI;
using System.Windows.Controls;

namespace Manager.Dialogs
{
    /// <summary>
    /// Interaction logic for NetworkCredentialDialog.xaml
    /// </summary>
    public partial class NetworkCredentialDialog : Window
    {
        #region Constructor
        public NetworkCredentialDialog()
        {
            InitializeComponent();
        }
        #endregion

        #region Event Handlers
        private void CmdOk_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Selects the whole password only when focus arrived with Tab held down, so tabbing in
        /// lets typing replace the old value.
        /// </summary>
        private void txtPassword_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (e.KeyboardDevice.IsKeyDown(Key.Tab))
                ((PasswordBox)sender).SelectAll();
        }

        /// <summary>
        /// A password box cannot be bound, so each change is handed to the view model.
        /// </summary>
        private void txtPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            (this.DataContext as Manager.ViewModel.NetworkCredentialDialogViewModel).PassWord = ((PasswordBox)sender).Password;
        }
        /// <summary>
        /// Closes exactly as OK does, so the window itself cannot tell which button was used.
        /// </summary>
        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        #endregion
    }
}
