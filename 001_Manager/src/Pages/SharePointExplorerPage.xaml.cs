/*
 * Code-behind for a page that browses SharePoint, OneDrive or Teams content and lets items be
 * added to an archive. All handlers read their state from the DataContext, cast to
 * SharePointExplorerPageViewModel, so the view model must be set before the page loads or a button
 * is clicked. On load the archive job type picks how the breadcrumb root and master list are
 * filled. The connect handler signs in again for the current job type. When the account or tenant
 * has changed, it moves the new token cache from the temp folder into the repository's Settings
 * folder and opens a fresh page in a flyout.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using System.Windows.Threading;



using Core;
using Core.Archive.Models;


using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Teams;
using Manager.ViewModel;
using Newtonsoft.Json.Linq;
using Manager.Dialogs;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for SharePointExplorerPage.xaml
    /// </summary>
    public partial class SharePointExplorerPage : ContentPage
    {
        private const string ClientId = "<client-id>";

        /// <summary>
        /// Each instance passes a newly generated Guid to the ContentPage base constructor.
        /// </summary>
        public SharePointExplorerPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs as async void, so every exception is caught here and logged with Guid.Empty;
        /// nothing reaches the caller. In each branch the breadcrumb root is added before the list
        /// is loaded.
        /// </summary>
        protected override async void OnPageLoaded()
        {
            base.OnPageLoaded();
            try
            {
            	SharePointExplorerPageViewModel vm = DataContext as SharePointExplorerPageViewModel;
                SharePointListViewModel ListVM = vm.MasterListViewModel;
			    SharePointBreadcrumbControlViewModel bcVm = vm.BreadcrumbViewModel;
			    SPWebCache rootWeb = vm.ContextContainer.CurrentSPContext.Web;

			    if (vm.ArchiveJobType == ArchiveJobType.OneDrive)
			    {
			        await bcVm.AddToCollection(rootWeb);
                    // Interlocked.Increment changes the shared pageCounter atomically, so each
                    // load request built here carries its own number.
                    SharePointListViewModel.LoadInfo input = new SharePointListViewModel.LoadInfo(rootWeb, true, Interlocked.Increment(ref ListVM.pageCounter));
                    await ListVM.SendOneDriveUsers(input);
			    }
			    else if(vm.ArchiveJobType == ArchiveJobType.Teams)
			    {
			        // Teams has no root web to show, so the breadcrumb starts from a fixed "Teams"
			        // entry with the Team category.
			        await bcVm.AddToCollection("Teams", SharePointItemCategory.Team);
                    await ListVM.LoadTeamsAsync();
			    }
			    else if(vm.IsSiteCollectionAdmin)
				{
				    await bcVm.AddToCollection(rootWeb);
				    // Site collection admins load in two steps: the properties come from the root
				    // web's context and are then passed to the site collection load.
				    var sitesInfo = await ListVM.LoadSiteCollectionPropertiesAsync(rootWeb.Context);
                    await ListVM.LoadSiteCollectionAsync(sitesInfo);
				}
				else
				{
				    await bcVm.AddToCollection(rootWeb);
                    await ListVM.LoadAsync(rootWeb, false);
				}
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, nameof(SharePointExplorerPage), nameof(OnPageLoaded), ex.Message);
            }
        }


        
        /// <summary>
        /// Passes the master list's current selection, which may be null, to the view model's
        /// add-to-archive command.
        /// </summary>
        private void AddButton_Click(object sender, RoutedEventArgs e)
        {
            SharePointExplorerPageViewModel vm = DataContext as SharePointExplorerPageViewModel;
            SharePointListViewItemModel viewModel = vm.MasterListViewModel.SelectedItem;
            vm.AddItemToArchiveCommand.Execute(viewModel);
        }

        private void BackToArchiveSettingsPage(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        /// <summary>
        /// Steps the main window's frame back one entry; if there is no back history, nothing
        /// happens.
        /// </summary>
        private void NavigateToArchiveSetting(object sender, MouseButtonEventArgs e)
        {
            NavigationService navService = (System.Windows.Application.Current.MainWindow as MainWindow).mainFrame.NavigationService;
            if (navService.CanGoBack)
            {
                navService.GoBack();
            }
        }

        private void DynamicExpansion_Click(object sender, RoutedEventArgs e)
        {
            ActionButtonViewModel viewModel = (sender as Button).Content as ActionButtonViewModel;
            // Stores the geometry returned by TogglePageExpansion on the clicked button's content
            // view model.
            viewModel.GeometryData = TogglePageExpansion();
        }

        private void SaveSettings_Click(object sender, RoutedEventArgs e)
        {
            // The new page is expected to create its own ArchiveSettingsPageViewModel as
            // DataContext. The repository view model's settings, name, description and tags are
            // copied onto it, along with a reference to the repository view model itself, before
            // it is shown.
            ArchiveSettingsPage settingPage = new ArchiveSettingsPage();
			SharePointExplorerPageViewModel vm = this.DataContext as SharePointExplorerPageViewModel;
            RepositoryPageViewModel repoPageViewModel = vm.RepoPageViewModel;
			ArchiveSettingsPageViewModel settingPageVM = settingPage.DataContext as ArchiveSettingsPageViewModel;
			settingPageVM.Settings = repoPageViewModel.Settings;
	        settingPageVM.Name = repoPageViewModel.Name;
	        settingPageVM.Description = repoPageViewModel.Description;
	        settingPageVM.Tags = repoPageViewModel.Tags;
	        settingPageVM.RepositoryPageViewModel = repoPageViewModel;
            ShowInsideFlyout(settingPage);
        }

        public async void breadCrumb_ConnectClicked(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                var vm = this.DataContext as SharePointExplorerPageViewModel;
                // Office365 uses the online scopes with isOneDrive false. OneDrive and
                // PersonalSite share one cache file name and the OneDrive scopes. Teams has its
                // own path, and any other job type goes to the on-premise credential dialog.
                if (vm.ArchiveJobType == ArchiveJobType.Office365)
                {
                    await this.ConnectOffice365ViaOnDriveForbusiness("Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3", Product.OnlineScopes, false);
                }
                else if (vm.ArchiveJobType == ArchiveJobType.OneDrive || vm.ArchiveJobType == ArchiveJobType.PersonalSite)
                {
                    await this.ConnectOffice365ViaOnDriveForbusiness("OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3", Product.OneDriveScopes, true);
                }
                else if (vm.ArchiveJobType == ArchiveJobType.Teams)
                {
                    await this.ConnectOffice365ViaTeams("Team_57AC30D4-242A-4407-A462-BCFB176783B2.bin3", Product.TeamScopes);
                }
                else
                {
                    await this.ConnectSharePointOnPremiseAsync();
                }
             
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, nameof(SharePointExplorerPage), nameof(breadCrumb_ConnectClicked), ex.Message);
            }
        }

        private async Task ConnectSharePointOnPremiseAsync()
        {
            try
            {
                RepositoryPageViewModel repoPageViewModel = (DataContext as SharePointExplorerPageViewModel).RepoPageViewModel;
            	// The context is captured before the dialog opens, so a change afterwards shows
            	// that the dialog made a new connection.
            	SPClaimsContext spClaimsContextOld = repoPageViewModel.Context;
            	// Settings are read from the repository's own Settings folder under the common
            	// archive repository path.
            	ArchiveSettings archiveSettings = await ArchiveSettings.LoadProjectAsync(Path.Combine(Product.CommonArchiveRepositoryFolderPath, repoPageViewModel.Name, "Settings"));
            	SPCredentialViewModel vm = new SPCredentialViewModel(repoPageViewModel);
                await vm.LoadRecentSiteUrl();
                vm.WindowLoad.Execute(null);
                // The flag is set again for every source, so it ends with the last source's value.
                // For example, sources with URLs "x" and then blank add one recent site but leave
                // the flag false. With no sources, the value set during WindowLoad stays.
                foreach(ArchiveSource newSource in archiveSettings.ContentSources)
                {
                    if (!string.IsNullOrWhiteSpace(newSource.Url))
                    {
                        vm.ConnectedSites.Add(new ConnectedSitesStats() { Url = newSource.Url, ProfileName = newSource.Profile.Name, Mode = newSource.Profile.AuthenticationMode });
                        vm.ShowRecentlyConnectedSites = true;
                    }
                    else
                    {
                        vm.ShowRecentlyConnectedSites = false;
                    }
                }
                SPCredentialDialog spCredentialDialog = new SPCredentialDialog() { DataContext = vm, Owner = System.Windows.Application.Current.MainWindow };
            	spCredentialDialog.Activate();
                // ShowDialog blocks until the credential dialog closes, so the context check below
                // sees its result.
                spCredentialDialog.ShowDialog();
                // If the context changed, the old explorer is replaced: a new view model is built
                // from the credential view model and linked to the items-to-archive view model,
                // and a new explorer page is shown in a flyout.
                if (repoPageViewModel.Context != spClaimsContextOld)
                {
                    ItemsToArchiveViewModel itemsToArchiveViewModel = repoPageViewModel.ArchiveItemsViewModel;
                	itemsToArchiveViewModel.NewArchiveRepoVisibility = System.Windows.Visibility.Collapsed;
                	SharePointExplorerPageViewModel vm1 = new SharePointExplorerPageViewModel(vm, repoPageViewModel);
                	vm1.MasterListViewModel.ArchiveMenuButtonVisibility = System.Windows.Visibility.Visible;
                    itemsToArchiveViewModel.ExplorerViewModel = vm1;
                    SharePointExplorerPage explorerpage = new SharePointExplorerPage();
                    explorerpage.DataContext = vm1;
                    ShowInsideFlyout(explorerpage);
                }
            }
            catch(Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, nameof(SharePointExplorerPage), nameof(ConnectSharePointOnPremiseAsync), ex.Message);
            }
        }

        private async Task ConnectOffice365ViaTeams(string fileName, string[] scopes)
        {
            try
            {
                SharePointExplorerPageViewModel vm = this.DataContext as SharePointExplorerPageViewModel;
                // Authentication writes its token cache to this temp path first; it is only moved
                // into the repository once the new login is accepted.
                string tempCacheFilePath = Path.Combine(Product.TempFolder, fileName);

                // The main window is set on the static ParentWindowXaml before the client context
                // is created.
                ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                ClientApplicationContext clientApplicationContext = ClientApplicationContext.Create(ClientId, tempCacheFilePath);
                if (!Directory.Exists(Product.TempFolder))
                {
                    Directory.CreateDirectory(Product.TempFolder);
                }

                // The Teams context is requested with Product.TeamScopes, not the scopes argument.
                TeamContext teamContext = await clientApplicationContext.CreateTeamContextAsync(Product.TeamScopes);
                string[] arrSiteUrlInput = vm.ArchiveSelectionPageVM.CalculateHubSitePath(teamContext.RootSiteUrl);

                if (teamContext != null)
                {
                    // Only a different tenant ID starts the switch; a login to the same tenant
                    // throws away the temp cache in the else branch.
                    if (!object.Equals(vm.ArchiveSelectionPageVM.TeamContext.TenantId, teamContext.TenantId))
                    {
                        SPClaimsContext SPClaimsContext = await clientApplicationContext.CreateSharePointContextAsync(teamContext.RootSiteUrl, arrSiteUrlInput);
                        string cacheFilePath = Path.Combine(Product.CommonArchiveRepositoryFolderPath, vm.ArchiveSelectionPageVM.RepoViewModel.Name, "Settings", fileName);
                        // File.Move throws if the target file exists, so the old cache is deleted
                        // first; File.Delete does nothing for a missing file.
                        File.Delete(cacheFilePath);
                        File.Move(tempCacheFilePath, cacheFilePath);
                        // The Teams context, the SharePoint context and the cache path are all
                        // replaced on the shared selection view model before the new explorer view
                        // model is built from it.
                        vm.ArchiveSelectionPageVM.TeamContext = teamContext;
                        vm.ArchiveSelectionPageVM.SPClaimsContext = SPClaimsContext;
                        vm.ArchiveSelectionPageVM.CacheFilePath = cacheFilePath;
                        vm.ArchiveItemsViewModel.NewArchiveRepoVisibility = System.Windows.Visibility.Collapsed;

                        SharePointExplorerPage explorerpage = new SharePointExplorerPage();
                        var archiveSelector = vm.ArchiveSelectionPageVM;
                        SharePointExplorerPageViewModel vm1 = 
                            new SharePointExplorerPageViewModel(archiveSelector, cacheFilePath, ArchiveJobType.Teams);
                        vm1.MasterListViewModel.ArchiveMenuButtonVisibility = Visibility.Visible;
                        vm1.MasterListViewModel.IsArchiveJobType = ArchiveJobType.Teams;
                        vm.ArchiveItemsViewModel.ExplorerViewModel = vm1;
                        explorerpage.DataContext = vm1;
                        this.ShowInsideFlyout(explorerpage);
                    }
                    else
                    {
                        File.Delete(tempCacheFilePath);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, nameof(SharePointExplorerPage), "NavigateToSharePointExplorerPage", ex.Message);
            }
        }

        /// <summary>
        /// Works like the Teams path, but the change is detected from URLs, and the next page is
        /// the URL selection page rather than a new explorer.
        /// </summary>
        private async Task ConnectOffice365ViaOnDriveForbusiness(string fileName, string[] scopes, bool isOneDrive)
        {
            try
            {
                SharePointExplorerPageViewModel vm = this.DataContext as SharePointExplorerPageViewModel;
                // Read before M365Context is replaced, so the message below can name both the
                // previous user and the new one.
                string currentUserName = vm.ArchiveSelectionPageVM.M365Context.UserName;
                string tempCacheFilePath = Path.Combine(Product.TempFolder, fileName);

                ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                M365Context m365Context = await ClientApplicationContext.Create(ClientId, tempCacheFilePath).CreateM365ContextAsync(scopes, isOneDrive);
                if (m365Context != null)
                {
                    // A switch is accepted when either the admin URL or the personal URL differs,
                    // compared without regard to case. When both match, the new login counts as
                    // the same account and its temp cache is deleted.
                    if (!string.Equals(vm.ArchiveSelectionPageVM.M365Context.AdminUrl, m365Context.AdminUrl, StringComparison.InvariantCultureIgnoreCase) || !string.Equals(vm.ArchiveSelectionPageVM.M365Context.PersonalUrl, m365Context.PersonalUrl, StringComparison.InvariantCultureIgnoreCase))
                    {
                        vm.ArchiveSelectionPageVM.M365Context = m365Context;
                        // This is overwritten in both branches below. For OneDrive the
                        // administrator flag chooses between the tenant-wide job type and the
                        // single-user one.
                        ArchiveJobType archiveType = ArchiveJobType.None;
                        if (isOneDrive)
                        {
                            archiveType = m365Context.IsAdmin ? ArchiveJobType.OneDrive : ArchiveJobType.PersonalSite;
                        }
                        else
                        {
                            archiveType = ArchiveJobType.Office365;
                        }
                        string cacheFilePath = Path.Combine(Product.CommonArchiveRepositoryFolderPath, vm.ArchiveSelectionPageVM.RepoViewModel.Name, "Settings", fileName);
                        // As on the Teams path, the old repository cache is deleted so the move
                        // can't fail on an existing file.
                        File.Delete(cacheFilePath);
                        File.Move(tempCacheFilePath, cacheFilePath);
                        UrlSelectionPage urlSelectionPage = new UrlSelectionPage();
                        // The URL selection view model gets the shared selection view model and
                        // the job type worked out above, so the next page works with the new
                        // context.
                        UrlSelectionPageViewModel urlSelectionPageViewModel = new UrlSelectionPageViewModel(vm.ArchiveSelectionPageVM, archiveType);
                        urlSelectionPageViewModel.ShowMessageText = true;
                        urlSelectionPageViewModel.MessageText = "You are successfully changed from " + currentUserName + " to " + m365Context.UserName;
                        urlSelectionPage.DataContext = urlSelectionPageViewModel;
                        this.ShowInsideFlyout(urlSelectionPage);
                    }
                    else
                    {
                        File.Delete(tempCacheFilePath);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(System.Guid.Empty, nameof(SharePointExplorerPage), "NavigateToUrlSelectionPage", ex.Message);
            }
        }
    }
}
