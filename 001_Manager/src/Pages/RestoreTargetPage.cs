/*
 * Lets the user choose a SharePoint location as the restore target for the item currently selected
 * in the restore list. On load the breadcrumb and master list are filled from the current
 * context's web and the first list entry is preselected. OK swaps the selected restore item for
 * one whose target details come from the chosen location. Connect opens a credential dialog seeded
 * with recently used sites and, when a context is returned, reloads breadcrumb and list from the
 * new web and makes the new credential view model the one OK reads from. Each handler logs
 * exceptions with Guid.Empty and the message only, without rethrowing.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Core.Archive;
using Core.Restore.Models;
using Manager.Dialogs;
using Manager.Utilities;
using Manager.View;
using Manager.ViewModel;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RestoreTargetPage.xaml
    /// </summary>
    public partial class RestoreTargetPage : ContentPage
    {
        public RestoreTargetPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        protected override async void OnPageLoaded()
        {
            // The base load runs before any awaited work, so it does not wait for the SharePoint
            // loads.
            base.OnPageLoaded();
            try
            {
                var viewModel = DataContext as RestoreTargetPageViewModel;
                var spListViewModel = viewModel.SharepointMasterListViewModel;
                var sPBreadcrumbViewModel = viewModel.SharepointBreadcrumbViewModel;
                var web = viewModel.ContextContainer.CurrentSPContext.Web;

                // The list is marked busy before the breadcrumb and list loads are awaited, in
                // that order.
                spListViewModel.IsSPListViewBusy = true;
                await sPBreadcrumbViewModel.AddToCollection(web);
                await spListViewModel.LoadAsync(web, false);

                // Preselecting the first entry lets OK proceed without a click; an empty list
                // leaves SelectedItem unchanged.
                if (spListViewModel.Items.Count > 0)
                {
                    spListViewModel.SelectedItem = spListViewModel.Items[0];
                }
                // The archive menu button is hidden on this page.
                viewModel.SPListViewModel.ArchiveMenuButtonVisibility = Visibility.Collapsed;

                DataContext = viewModel;
            }
            catch (Exception exc)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(RestoreTargetPage), nameof(OnPageLoaded), exc.Message);
            }
        }

        private void PageCloseControlClicked(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        private void TogglePageCommandClicked(object sender, RoutedEventArgs e)
        {
            ((((sender as Button).Content as ActionButtonViewModel).GeometryData)) = TogglePageExpansion();
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var viewModel = DataContext as RestoreTargetPageViewModel;

                var itemViewModel = viewModel.SPCredentialViewModel.ItemsToRestoreViewModel.SelectedRestoreItem;
                var currentTargetItem = itemViewModel.Model;
                // savedItem keeps the original model so it can be put back if loading the target
                // details fails.
                var savedItem = currentTargetItem;
                // Without a chosen location the user is alerted and the restore list is left
                // untouched.
                if (viewModel.SharepointMasterListViewModel.SelectedItem == null)
                {
                    NotificationBoxHelper.OpenNotification("Please select a target location to restore", 3, "Alert");
                    return;
                }
                // The item is removed before its target is loaded and added back in both outcomes
                // below.
                viewModel.SPCredentialViewModel.ItemsToRestoreViewModel.RemoveItem(currentTargetItem, itemViewModel);

                // The target is filled from the selected location; null means it failed.
                currentTargetItem = viewModel.LoadTargetDetails(currentTargetItem);
                // The target type is forced to Folder only when the chosen entry has an associated
                // folder whose item is a folder; otherwise the type from LoadTargetDetails stays.
                if (currentTargetItem != null && viewModel.SharepointMasterListViewModel.SelectedItem.AssociatedFolder != null && viewModel.SharepointMasterListViewModel.SelectedItem.AssociatedFolder.Item.IsFolder)
                {
                    currentTargetItem.Target.Type = RestoreTargetType.Folder;
                }
                // The page closes only on success; on failure the original item is re-added and
                // the page stays open.
                if (currentTargetItem != null)
                {
                    viewModel.SPCredentialViewModel.ItemsToRestoreViewModel.AddItem(currentTargetItem);
                    CancelFlyoutOrPage();
                }
                else
                {
                    viewModel.SPCredentialViewModel.ItemsToRestoreViewModel.AddItem(savedItem);
                }
            }
            catch (Exception exc)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(RestoreTargetPage), nameof(OK_Click), exc.Message);
            }
        }

        public async void sharepointBreadCrumb_ConnectClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Recent sites are the distinct ParentWebUrl values of restore items saved under
                // the RestoreFolder's Settings path.
                var settings = await RestoreSettings.LoadProjectAsync(System.IO.Path.Combine(Core.Product.RestoreFolder, "Settings"));
                var recentsites = settings.RestoreItems.Select(w => w.Target.ParentWebUrl).Distinct();
                var viewModel = DataContext as RestoreTargetPageViewModel;
                var credentialViewModel = new SPCredentialViewModel(viewModel.SharepointBreadcrumbViewModel.ExplorerViewModel.RestoreItemsViewModel);
                await credentialViewModel.LoadRecentSiteUrl();

                // recentsites is a deferred query that Count and foreach each evaluate again;
                // blank URLs count toward showing the recent list but are skipped when entries are
                // added.
                if (recentsites.Count() > 0)
                {
                    credentialViewModel.ShowRecentlyConnectedSites = true;

                    foreach (var webUrl in recentsites)
                    {
                        if (!string.IsNullOrWhiteSpace(webUrl))
                        {
                            // Distinct compares case-sensitively while this lookup ignores case,
                            // so "site/A" and "site/a" produce two entries that both take the
                            // profile of the first matching item.
                            var foundItem = settings.RestoreItems.FirstOrDefault(w => string.Equals(webUrl, w.Target.ParentWebUrl, StringComparison.InvariantCultureIgnoreCase));
                            credentialViewModel.ConnectedSites.Add(new ConnectedSitesStats() { Url = webUrl, ProfileName = foundItem.Target.Profile.Name, Mode = foundItem.Target.Profile.AuthenticationMode });
                        }
                    }
                }
                else
                {
                    credentialViewModel.ShowRecentlyConnectedSites = false;
                }

                var spCredentialDialog = new SPCredentialDialog
                {
                    DataContext = credentialViewModel,
                    Owner = Application.Current.MainWindow
                };
                spCredentialDialog.Activate();
                // ShowDialog blocks until the dialog closes; a non-null Context afterwards is
                // treated as a successful connection.
                spCredentialDialog.ShowDialog();

                if (credentialViewModel.Context != null)
                {
                    // The breadcrumb is cleared before the new web is added so the trail starts at
                    // the new site; SPCredentialViewModel is replaced last, so later OK clicks use
                    // its ItemsToRestoreViewModel.
                    credentialViewModel.ItemsToRestoreViewModel.SelectedRestoreItem.ProfileName = credentialViewModel.AuthText;
                    viewModel.SharepointBreadcrumbViewModel.ClearCollection();

                    await viewModel.SharepointBreadcrumbViewModel.AddToCollection(credentialViewModel.Context.Web);
                    await viewModel.SharepointMasterListViewModel.LoadAsync(credentialViewModel.Context.Web, false);
                    viewModel.SPCredentialViewModel = credentialViewModel;
                }
            }
            catch (Exception exc)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(RestoreTargetPage), nameof(sharepointBreadCrumb_ConnectClicked), exc.Message);
            }
        }

        private void CancelClicked(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }
    }
}
