/*
 * Backs a dialog that asks for a network server, user name and password and tests them against the
 * server before allowing the window to close. The server name is prefilled from the host part of
 * the common archive repository path when that path is UNC. OKCommand first checks that all three
 * fields are filled, then calls NetworkCredentialManagement.CheckNetworkCredential and reports the
 * outcome through ErrorText and CloseWindow.
 */
using Core.ViewModel;
using Manager.Utilities;
using System;
using System.Windows.Input;

namespace Manager.ViewModel
{
    public class NetworkCredentialDialogViewModel : ViewModelBase
    {
        #region Fields

        private string _userName;
        private string _passWord;
        private string _serverName;
        private string _errorText;
        private bool _isPasswordFocused;
        private bool _closeWin;
        #endregion
        #region Constructor

        public NetworkCredentialDialogViewModel()
        {
            // The Uri constructor throws UriFormatException for a relative path, so the configured
            // path must be absolute. A path that is not UNC leaves _serverName null for the user
            // to fill in.
            Uri uriTargetPath = new Uri(Core.Product.CommonArchiveRepositoryFolderPath);
            if (uriTargetPath.IsUnc)
            {
                // For a path like \\host\share\folder, Host is "host".
                this._serverName = uriTargetPath.Host;
            }
            _userName = string.Empty;
            _passWord = string.Empty;
            this._errorText = string.Empty;
        }
        #endregion
        #region Commands
        private ICommand _okCommand;
        public ICommand OKCommand
        {
            get
            {
                return _okCommand ?? (_okCommand = new RelayCommand(obj =>
                {
                    // A failed check keeps the window open with a message; CloseWindow becomes
                    // true only when the credential is accepted.
                    if (CheckCredentialFieldOK())
                    {
                        if (!NetworkCredentialManagement.CheckNetworkCredential(ServerName, UserName, PassWord))
                        {
                            ErrorText = "The credential is wrong";
                            CloseWindow = false;
                        }
                        else
                            CloseWindow = true;
                    }
                }));
            }
        }

        private bool CheckCredentialFieldOK()
        {
            bool flag = true;
            // Checks the server, the user and then the password, and reports only the first empty
            // one; when all are filled, any earlier message is cleared.
            if (string.IsNullOrEmpty(ServerName))
            {
                flag = false;
                this.ErrorText = "Enter Server Name";
            }
            else if (string.IsNullOrEmpty(UserName))
            {
                flag = false;
                this.ErrorText = "Enter User Name";
            }
            else if (string.IsNullOrEmpty(PassWord))
            {
                flag = false;
                // Also asks the view to move focus to the password box.
                this.IsPasswordFocused = true;
                this.ErrorText = "Enter Password";
            }
            else
            {
                this.ErrorText = string.Empty;
            }
            return flag;
        }
        #endregion
        #region Properties
        public string UserName
        {
            get { return _userName; }
            set
            {
                _userName = value;
                OnPropertyChanged("UserName");
            }
        }

        public string PassWord
        {
            get { return _passWord; }
            set
            {
                _passWord = value;
                OnPropertyChanged("PassWord");
            }
        }

        public string ServerName
        {
            get { return _serverName; }
            set
            {
                _serverName = value;
                OnPropertyChanged("ServerName");
            }
        }

        public string ErrorText
        {
            get { return _errorText; }
            set
            {
                _errorText = value;
                OnPropertyChanged("ErrorText");
            }
        }
        public bool IsPasswordFocused
        {
            get { return _isPasswordFocused; }
            set
            {
                _isPasswordFocused = value;
                OnPropertyChanged("IsPasswordFocused");
            }
        }

        public bool CloseWindow
        {
            get { return _closeWin; }
            set
            {
                _closeWin = value;
                OnPropertyChanged("CloseWindow");
            }
        }
        #endregion
    }
}
