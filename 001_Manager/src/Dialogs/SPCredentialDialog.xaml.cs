/*
 * Code-behind for a SharePoint sign-in window whose DataContext is an SPCredentialViewModel. It
 * widens itself when there are connected sites to list, and copies a clicked site's URL, profile
 * and mode into the input boxes. It forwards password edits to the view model and enables or
 * disables the profile and password inputs from the authentication choice. Cancel records a false
 * dialog result on the view model before closing.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Web.UI;
using System.Windows.Controls;

using Pelvera.SharePoint.Core;
using Manager.ViewModel;

namespace Manager.Dialogs
{
    /// <summary>
    /// Interaction logic for SPCredentialDialog.xaml
    /// </summary>
    public partial class SPCredentialDialog : Window
    {
        #region Constructor
        public SPCredentialDialog()
        {
            InitializeComponent();

            DataContextChanged += SPCredentialDialog_DataContextChanged;
        }

        /// <summary>
        /// Runs on every DataContext change: a view model with no connected sites gives a window
        /// 450 wide, and any other count gives 800.
        /// </summary>
        private void SPCredentialDialog_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((e.NewValue as SPCredentialViewModel).ConnectedSites.Count == 0)
            {
                Width = 450;
                return;
            }
            Width = 800;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Can be set only from inside this assembly; nothing in this class reads or assigns it.
        /// </summary>
        public SPClaimsContext Context
        {
            get;
            internal set;
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Marks the view model's result false before closing, so code reading the view model
        /// afterwards sees a cancel.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            (this.DataContext as SPCredentialViewModel).DialogResult = false;
            Close();
        }

        /// <summary>
        /// Uses the same Tab-only select-all rule as the network credential dialog.
        /// </summary>
        private void txtPassword_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (e.KeyboardDevice.IsKeyDown(Key.Tab))
                ((PasswordBox)sender).SelectAll();
        }

        /// <summary>
        /// Copies the text across on each change because PasswordBox.Password is not a bindable
        /// property.
        /// </summary>
        private void txtPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            (this.DataContext as SPCredentialViewModel).PasswordBoxText = txtPassword.Password;
        }

        private void Border_ConnectedSiteMouseDown(object sender, MouseButtonEventArgs e)
        {
            ConnectedSitesStats cs = (sender as Border).DataContext as ConnectedSitesStats;
            cmbUrl.Text = cs.Url;
            cmbProfile.Text = cs.ProfileName;
            cmbMode.Text = cs.Mode.ToString();
            if (cmbMode.Text == "Federated")
            {
                cmbMode.Text = "Federated Identity";
                cmbProfile.Text = Environment.UserDomainName + "\\" + Environment.UserName;
            }
            if (cmbMode.Text == "CloudIdentity")
            {
                cmbMode.Text = "Cloud Identity";
            }

        }

        /// <summary>
        /// Any profile selection replaces the password box contents with placeholder text and tags
        /// the box with a marker string.
        /// </summary>
        private void cmbProfile_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            txtPassword.Password = "Stored Credential";
            txtPassword.Tag = "STORED_PROFILE_PASSWORD";
        }
        /// <summary>
        /// Empties the URL, profile, mode and password together; nothing is cleared when the URL
        /// text is null.
        /// </summary>
        private void clearClick(object sender, RoutedEventArgs e)
        {
            if(cmbUrl.Text != null)
            {
                cmbUrl.Text = "";
                cmbProfile.Text = "";
                cmbMode.Text = "";
                txtPassword.Password = "";
            }
        }

        /// <summary>
        /// The null checks cover the handler firing before the profile and password controls exist,
        /// such as while the XAML is still loading. Authentication index 3 disables both inputs,
        /// and every other index enables them.
        /// </summary>
        private void cmbAuthModeSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var viewModel = this.DataContext as SPCredentialViewModel;
            if (cmbProfile != null && txtPassword != null)
            {
                if(viewModel.AuthenticationSelectedIndex == 3)
                {
                    cmbProfile.IsEnabled = false;
                    txtPassword.IsEnabled = false;
                }
                else
                {
                    cmbProfile.IsEnabled = true;
                    txtPassword.IsEnabled = true;
                }
            }
        }
        #endregion

    }
}
