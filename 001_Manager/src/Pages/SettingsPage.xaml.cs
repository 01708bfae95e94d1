/*
 * Shows product settings with a link that opens a network credential dialog. When the dialog ends
 * with its close flag set, the link is hidden and the common archive folder path is validated
 * again.
 */
using Core.Archive;
using Core.Utilities;
using Manager.Dialogs;
using Manager.ViewModel;
using Manager.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for SettingsPage.xaml
    /// </summary>
    public partial class SettingsPage : ContentPage
    {
        /// <summary>
        /// Unlike the other pages, which each get a new Guid, this page passes a fixed identifier,
        /// so every instance has the same page id.
        /// </summary>
        public SettingsPage() : base("PRODUCT-SETTINGS-PAGE")
        {
            InitializeComponent();
            this.PageTitle = "Settings";
            this.PageDescription = "Settings";
        }

        private void HyperLink_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
                SettingsPageViewModel viewModel = this.DataContext as SettingsPageViewModel;
                NetworkCredentialDialog dialog = new NetworkCredentialDialog();
                NetworkCredentialDialogViewModel network = new NetworkCredentialDialogViewModel();
                dialog.Owner = mainWindow;
                dialog.DataContext = network;
                // ShowDialog blocks until the dialog closes; the outcome is read from the view
                // model's CloseWindow flag, not from the dialog result.
                dialog.ShowDialog();
                if (network.CloseWindow == true)
                {
                    viewModel.ShowHyperLink = false;
                    // Validation is keyed by the property name as a string literal, so renaming
                    // that property means changing this literal too.
                    viewModel.IsFormPathValid("CommonArchiveFolderPath");
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
