/*
 * Handles a credential page that works with stored profiles. Loading asks the DataContext view
 * model to load profiles. Choosing a profile puts a placeholder and marker into the password box.
 * Reset returns to the stored-profile option and clears the name, user, profile and password
 * entries. The remaining handlers toggle page expansion, cancel, or step back in the main window's
 * frame.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using Core;
using Manager.View;
using System.Data.SQLite;
using System.Web;
using System.Web.Configuration;
using System.Windows.Interactivity;
using Manager.ViewModel;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for OneDriveCredential.xaml
    /// </summary>
    public partial class OneDriveCredentialPage : ContentPage
    {
        /// <summary>
        /// Each instance gets a fresh Guid for the base page.
        /// </summary>
        public OneDriveCredentialPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        /// <summary>
        /// Requires the DataContext to be an OneDriveCredentialPageViewModel; any other value makes
        /// the cast null and the LoadProfiles call throws.
        /// </summary>
        protected override void OnPageLoaded()
        {
            base.OnPageLoaded();
            OneDriveCredentialPageViewModel OneDriveCredentialPageViewModel = DataContext as OneDriveCredentialPageViewModel;
            OneDriveCredentialPageViewModel.LoadProfiles();
        }

        /// <summary>
        /// Stores the value returned by TogglePageExpansion into the GeometryData of the button's
        /// Content, which must be an ActionButtonViewModel.
        /// </summary>
        private void ExpandButton_Click(object sender, RoutedEventArgs e)
        {
            ((sender as Button).Content as ActionButtonViewModel).GeometryData = TogglePageExpansion();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        private void NavigateBack_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Goes back in the main window's frame only when its journal has an earlier entry;
            // otherwise nothing happens.
            Frame mainFrame = (Application.Current.MainWindow as MainWindow).mainFrame;
            if (mainFrame.NavigationService.CanGoBack)
            {
                mainFrame.NavigationService.GoBack();
            }
        }

        private void UserComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        private void ProfileComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Fills the box with a placeholder and tags it, so a stored profile can be told apart
            // from a password the user typed.
            passwordBox.Password = "Stored Credential";
            passwordBox.Tag = "STORED_PROFILE_PASSWORD";
        }

        private void PasswordBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Selects the whole content only when focus arrives by Tab, so typing then replaces
            // the placeholder; focus from a mouse click leaves the caret alone.
            if (e.KeyboardDevice.IsKeyDown(Key.Tab))
            {
                (sender as PasswordBox).SelectAll();
            }
        }

        private async void ValidateButton_Click(object sender, RoutedEventArgs e)
        {
        }

        private void ResetButton_Click(object sender, RoutedEventArgs e)
        {
            storedProfileRadioButton.IsChecked = true;
            nameComboBox.Text = string.Empty;
            userComboBox.Text = string.Empty;
            profileComboBox.Text = string.Empty;
            OneDriveCredentialPageViewModel OneDriveCredentialPageViewModel = DataContext as OneDriveCredentialPageViewModel;
            // The password is cleared through the view model's PasswordBoxText property instead of
            // the control itself.
            OneDriveCredentialPageViewModel.PasswordBoxText = string.Empty;
        }

    }
}
