/*
 * Lets the user pick a restore target for a restore item and keeps the restore button in step with
 * whether items exist. A click on an item's text box records it as the selected item in
 * ItemsToRestoreViewModel. It then reopens a cached RestoreTargetPage, or asks for SharePoint
 * credentials in a modal dialog and builds the target page from the dialog's view model. On load
 * the view enables the restore button only when RestoreItems has entries.
 */
using Manager.Dialogs;
using Manager.Pages;
using Manager.ViewModel;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for ItemsToRestoreView.xaml
    /// </summary>
    public partial class ItemsToRestoreView : ContentView
    {
        public ItemsToRestoreView()
        {
            InitializeComponent();
        }

        private async void RestoreTarget_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            var parentWindow = Application.Current.MainWindow as MainWindow;
            var dataContext = this.DataContext as ItemsToRestoreViewModel;
            // The clicked TextBox's own DataContext is the row's RestoreItemViewModel, which is
            // how the click is tied to a specific item.
            var selectedItem = (sender as TextBox).DataContext as RestoreItemViewModel;

            dataContext.SelectedRestoreItem = selectedItem;

            // A cached page is reopened as it stands: its DataContext is not rebuilt here, so it
            // shows whatever source and target it was last given, and no credentials are asked
            // for.
            if (ContentPageHelper.IsPageCached<RestoreTargetPage>())
            {
                var page = ContentPageHelper.GetPage<RestoreTargetPage>();
                parentWindow.flyoutControl.OpenPage(page);
                return;
            }

            //Get SharePoint Context
            SPCredentialDialog dialog = new SPCredentialDialog();

            SPCredentialViewModel dlgViewModel = new SPCredentialViewModel(dataContext);
            // Recent sites are loaded before the dialog is bound and shown, so the dialog opens
            // with that data already in place.
            await dlgViewModel.LoadRecentSiteUrl();
            dialog.DataContext = dlgViewModel;

            dialog.Owner = Application.Current.MainWindow;
            dialog.Activate();
            // ShowDialog blocks until the dialog closes, so the checks below see the context and
            // result the dialog left behind.
            dialog.ShowDialog();

            // The page opens only when the dialog both set a context on this view model and ended
            // with DialogResult true; a cancel or a failed connection leaves the flyout unchanged.
            if (dataContext.Context != null && dlgViewModel.DialogResult)
            {
                var targetPage = ContentPageHelper.GetOrCreatePage<RestoreTargetPage>();
                RestoreTargetPageViewModel targetPageViewmodel = new RestoreTargetPageViewModel(dlgViewModel);
                targetPageViewmodel.OriginalSourceText = dataContext.SelectedRestoreItem.Url;
                // Web?.Url gives null when the context has no Web loaded, leaving the target text
                // empty.
                targetPageViewmodel.NewTargetUrlText = dataContext.Context.Web?.Url;
                targetPage.DataContext = targetPageViewmodel;

                parentWindow.flyoutControl.OpenPage(targetPage);
            }
            dialog = null;
            dlgViewModel = null;
        }

        public void ContentView_Loaded(object sender, RoutedEventArgs e)
        {
            var dataContext = this.DataContext as ItemsToRestoreViewModel;
            if(dataContext == null)
            {
                return;
            }

            // Example: three restore items enable the button, while an empty list disables it.
            if ( dataContext.RestoreItems.Count > 0)
            {
                dataContext.RestoreHomePageViewModel.EnableRestoreButton = true;
            }
            else
            {
                dataContext.RestoreHomePageViewModel.EnableRestoreButton = false;
            }
        }
    }
}
