/*
 * Lets the user pick the kind of archive source (SharePoint on-premises, SharePoint Online,
 * OneDrive or Teams) and opens the matching explorer or sign-in step inside a flyout. Each button
 * first checks whether a SharePointExplorerPage is cached. If it is and its view model has the
 * same ArchiveJobType as the button, that page is shown again. Otherwise a fresh flow runs: the
 * page's ArchiveSelectionPageViewModel (its DataContext) obtains a context, and a
 * UrlSelectionPage, a credential dialog or a new explorer page follows.
 */
using Manager.Dialogs;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.IO;
using Manager.ViewModel;
using Core.Archive.Models;
using Core;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for ArchiveSelectionPage.xaml
    /// </summary>
    public partial class ArchiveSelectionPage : ContentPage
    {
        /// <summary>
        /// Each instance passes a new Guid to the base page, so two selection pages never share an
        /// identifier.
        /// </summary>
        public ArchiveSelectionPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
            PageTitle = "Select The Archive";
            PageDescription = "";
        }

        private async void btnSPOnpremArchive_Click(object sender, RoutedEventArgs e)
        {
            // A cached explorer is reused only when its job type matches this button. With a
            // cached Teams explorer, this click goes on to ProcessOnPremiseInfoAsync.
            if (ContentPageHelper.IsPageCached<SharePointExplorerPage>())
            {
                var viewModel = ContentPageHelper.GetViewModel<SharePointExplorerPage, SharePointExplorerPageViewModel>();
                if (viewModel.ArchiveJobType == ArchiveJobType.SPOnPremises)
                {
                    var p = ContentPageHelper.GetPage<SharePointExplorerPage>();
                    ShowInsideFlyout(p);
                }
                else
                {
                    await ProcessOnPremiseInfoAsync();
                }
            }
            else
            {
                await ProcessOnPremiseInfoAsync();
            }
        }
        /// <summary>
        /// Closes this page first and then cancels whichever flyout or page hosts it.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            ClosePage();
            CancelFlyoutOrPage();
        }

        private async void btnOnedriveArchiveRepo_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Any exception from the cache lookup or the flow below is logged and swallowed,
                // so the click leaves the current view in place.
                if (ContentPageHelper.IsPageCached<SharePointExplorerPage>())
                {
                    var viewModel = ContentPageHelper.GetViewModel<SharePointExplorerPage, SharePointExplorerPageViewModel>();
                    // ProceedOnedriveInfo always creates its selection page as a OneDrive job.
                    if (viewModel.ArchiveJobType == ArchiveJobType.OneDrive)
                    {
                        var p = ContentPageHelper.GetPage<SharePointExplorerPage>();
                        ShowInsideFlyout(p);
                    }
                    else
                    {
                        await ProceedOnedriveInfo();
                    }
                }
                else
                {
                    await ProceedOnedriveInfo();
                }
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "btnOnedriveArchiveRepo_Click", _e.Message);
            }
        }

        /// <summary>
        /// Gets an M365 context for the OneDrive scopes, then shows a URL selection page bound to
        /// the same selection view model. A failure is logged under the name
        /// "ProcessOnedriveAsync", and no page opens.
        /// </summary>
        private async Task ProceedOnedriveInfo()
        {
            try
            {
                // The "as" cast gives null if DataContext is another type; the next call would
                // then throw, and the catch below logs it.
                var archiveSelectionPageViewModel = DataContext as ArchiveSelectionPageViewModel;
                // The file name, scopes and flag passed here differ from the SharePoint Online
                // call in ProceedSPOnlineInfo, which passes false.
                await archiveSelectionPageViewModel.GetM365ContextAsync("OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3", Product.OneDriveScopes, true);

                var p = new UrlSelectionPage
                {
                    DataContext = new UrlSelectionPageViewModel((ArchiveSelectionPageViewModel)DataContext, ArchiveJobType.OneDrive)
                };
                ShowInsideFlyout(p);
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "ProcessOnedriveAsync", _e.Message);
            }
        }

        /// <summary>
        /// Same reuse-or-rebuild choice as the other buttons, keyed on ArchiveJobType.Office365.
        /// </summary>
        private async void btnSPOnlineArchiveRepo_Click(object sender, RoutedEventArgs e)
        {
            if (ContentPageHelper.IsPageCached<SharePointExplorerPage>())
            {
                var viewModel = ContentPageHelper.GetViewModel<SharePointExplorerPage, SharePointExplorerPageViewModel>();
                if (viewModel.ArchiveJobType == ArchiveJobType.Office365)
                {
                    var p = ContentPageHelper.GetPage<SharePointExplorerPage>();
                    ShowInsideFlyout(p);
                }
                else
                {
                    await ProceedSPOnlineInfo();
                }
            }
            else
            {
                await ProceedSPOnlineInfo();
            }
        }

        /// <summary>
        /// Handles the Teams choice: the cached explorer is reused only if it was built for
        /// ArchiveJobType.Teams.
        /// </summary>
        private async void btnRefreshSPOntInfo_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (ContentPageHelper.IsPageCached<SharePointExplorerPage>())
                {
                    var viewModel = ContentPageHelper.GetViewModel<SharePointExplorerPage, SharePointExplorerPageViewModel>();
                    if(viewModel.ArchiveJobType == ArchiveJobType.Teams)
                    {
                        var p = ContentPageHelper.GetPage<SharePointExplorerPage>();
                        ShowInsideFlyout(p);
                    }
                    else
                    {
                        await ProcessTeamsAsync();
                    }
                }
                else
                {
                    await ProcessTeamsAsync();
                }
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "btnNewTeamsArchiveRepo_Click", _e.Message);
            }
        }

        /// <summary>
        /// Builds a Teams explorer page only after GetTeamContextAsync has set both TeamContext and
        /// SPClaimsContext. If either is null, no page opens, nothing is logged, and
        /// LoadingProgressBar is left as it was.
        /// </summary>
        private async Task ProcessTeamsAsync()
        {
            try
            {
                var archiveSelectionPageViewModel = DataContext as ArchiveSelectionPageViewModel;
                await archiveSelectionPageViewModel.GetTeamContextAsync();
                if (archiveSelectionPageViewModel.TeamContext != null && archiveSelectionPageViewModel.SPClaimsContext != null)
                {
                    archiveSelectionPageViewModel.LoadingProgressBar = false;
                    // Hides the new-repository option on the repository's item list and stores the
                    // new explorer view model there, so the list and the flyout share one explorer
                    // instance.
                    var vm = archiveSelectionPageViewModel.RepoViewModel.ArchiveItemsViewModel;
                    vm.NewArchiveRepoVisibility = Visibility.Collapsed;
                    
                    var p = new SharePointExplorerPage();
                    var viewModel = new SharePointExplorerPageViewModel(archiveSelectionPageViewModel, archiveSelectionPageViewModel.CacheFilePath, ArchiveJobType.Teams);
                    viewModel.MasterListViewModel.ArchiveMenuButtonVisibility = Visibility.Visible;
                    // Teams is set both in the constructor and on the master list, because the
                    // master list keeps its own job-type field.
                    viewModel.MasterListViewModel.IsArchiveJobType = ArchiveJobType.Teams;
                    vm.ExplorerViewModel = viewModel;
                    p.DataContext = viewModel;
                    ShowInsideFlyout(p);
                }
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "ProcessTeamsAsync", _e.Message);
            }
        }

        /// <summary>
        /// Follows the same steps as ProceedOnedriveInfo, but with the online scopes and an
        /// Office365 job type.
        /// </summary>
        private async Task ProceedSPOnlineInfo()
        {
            try
            {
                var archiveSelectionPageViewModel = DataContext as ArchiveSelectionPageViewModel;
                await archiveSelectionPageViewModel.GetM365ContextAsync("Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3", Product.OnlineScopes, false);
                
                var p = new UrlSelectionPage
                {
                    DataContext = new UrlSelectionPageViewModel((ArchiveSelectionPageViewModel)DataContext, ArchiveJobType.Office365)
                };
                ShowInsideFlyout(p);
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "ProcessSPOnlineInfoAsync", _e.Message);
            }
        }

        private async Task ProcessOnPremiseInfoAsync()
        {
            // Declared before the try so the variable exists outside it; only the catch path
            // follows after a failure.
            ArchiveSelectionPageViewModel archiveSelectionPageViewModel = null;
            try
            {
                archiveSelectionPageViewModel = DataContext as ArchiveSelectionPageViewModel;
                var repoViewModel = archiveSelectionPageViewModel.RepoViewModel;
                // Reads the repository's saved settings from the common repository folder, in a
                // subfolder named after the repository, then "Settings".
                var settings = await ArchiveSettings.LoadProjectAsync(System.IO.Path.Combine(Product.CommonArchiveRepositoryFolderPath, repoViewModel.Name, "Settings"));
                SPCredentialViewModel spCredential = new SPCredentialViewModel(repoViewModel);

                // The recent site URL is loaded and the window-load command is run before the
                // saved sources are added below, so those entries are appended after whatever
                // these two calls prepare.
                await spCredential.LoadRecentSiteUrl();
                spCredential.WindowLoad.Execute(null);
                // ShowRecentlyConnectedSites is overwritten on each pass, so only the last source
                // decides it. For example, sources [A with a URL, B with a blank URL] add A to
                // ConnectedSites but end with the flag false. With no sources, the flag keeps the
                // value set by the calls above.
                foreach (ArchiveSource url in settings.ContentSources)
                {
                    if (!string.IsNullOrWhiteSpace(url.Url))
                    {
                        spCredential.ConnectedSites.Add(new ConnectedSitesStats() { Url = url.Url, ProfileName = url.Profile.Name, Mode = url.Profile.AuthenticationMode });
                        spCredential.ShowRecentlyConnectedSites = true;
                    }
                    else
                        spCredential.ShowRecentlyConnectedSites = false;
                }

                SPCredentialDialog fm = new SPCredentialDialog();
                fm.DataContext = spCredential;
                fm.Owner = Application.Current.MainWindow;
                fm.Activate();
                // ShowDialog blocks until the credential dialog closes, so the check below runs
                // only after the user has finished or cancelled.
                fm.ShowDialog();
                // A non-null repository context after the dialog is the signal to continue. When
                // it is null, no explorer opens and the selection page stays shown.
                if (repoViewModel.Context != null)
                {
                    var vm = repoViewModel.ArchiveItemsViewModel;
                    vm.NewArchiveRepoVisibility = Visibility.Collapsed;

                    // This explorer is built from the credential view model and the repository,
                    // not with an explicit ArchiveJobType like the Teams path.
                    var viewModel = new SharePointExplorerPageViewModel(spCredential, repoViewModel);
                    viewModel.MasterListViewModel.ArchiveMenuButtonVisibility = Visibility.Visible;
                    vm.ExplorerViewModel = viewModel;
                    var p = new SharePointExplorerPage();
                    p.DataContext = viewModel;
                    ShowInsideFlyout(p);
                }
            }
            catch (Exception _e)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveSelectionPage", "ProcessOnPremiseInfoAsync", _e.Message);
            }
        }
    }
}
