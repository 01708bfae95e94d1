/*
 * Handles the buttons of a page that connects an archive repository to SharePoint Online or
 * OneDrive, and lets the user switch the signed-in account. Each connect handler reads the page's
 * view model from DataContext and builds a settings file path for the repository. It then creates
 * a SharePoint context through ClientApplicationContext, stores it on ArchiveSelectionVM and
 * passes it to NavigateToSharePointExplorerPage, which shows an explorer page in the flyout. The
 * change-user handlers sign in again into a temporary file and move it into the repository's
 * Settings folder only when the account URLs differ. Every handler logs exceptions rather than
 * letting them escape an async void method onto the dispatcher.
 */
using Core;
using Core.Archive.Models;
using Manager.ViewModel;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.OneDrive;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for UrlSelectionPage.xaml
    /// </summary>
    public partial class UrlSelectionPage : ContentPage
    {
        /// <summary>
        /// Client id passed to every ClientApplicationContext.Create call on this page, in both the
        /// connect and the change-user flows.
        /// </summary>
        private const String AadClientId = "<your-aad-client-id>";

        /// <summary>
        /// Each page instance passes a new Guid to the ContentPage base constructor, which runs
        /// before the XAML components are loaded.
        /// </summary>
        public UrlSelectionPage() : base(Guid.NewGuid()) => InitializeComponent();

        /// <summary>
        /// The clicked button's Content must be an ActionButtonViewModel, and its GeometryData
        /// receives the value returned by TogglePageExpansion.
        /// </summary>
        private void FlyoutOpenButton_Click(object sender, RoutedEventArgs e) => (((sender as System.Windows.Controls.Button).Content as Manager.ViewModel.ActionButtonViewModel)!).GeometryData = TogglePageExpansion();

        private void CancelButton_Click(object sender, RoutedEventArgs e) => CancelFlyoutOrPage();

        /// <summary>
        /// Connects to SharePoint, choosing a branch in order. If IsChecked is set, AdminUrl is
        /// used with the admin flag and an Office365 job. Otherwise LoadRootSiteUrl must return
        /// true, and RootSiteUrl is used for a SiteCollections job. Failing both, a notification is
        /// shown. In this method the progress bar is switched off only on the two early-return
        /// paths.
        /// </summary>
        private async void connectButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UrlSelectionPageViewModel? urlSelectionPageViewModel = DataContext as UrlSelectionPageViewModel;
                urlSelectionPageViewModel!.LoadingProgressBar = true;
                // The settings file sits under CommonArchiveRepositoryFolderPath/<repository
                // name>/Settings. changeUserSharePointButton_Click writes a file of the same name
                // into that folder.
                String claimsSettings = Path.Combine(Path.Combine(Product.CommonArchiveRepositoryFolderPath, urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Name!, "Settings"), "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
                SPClaimsContext? sPClaimsContext = null;
                if (urlSelectionPageViewModel!.IsChecked)
                {
                    String[] cookies = urlSelectionPageViewModel!.ArchiveSelectionVM!.CalculateHubSitePath(urlSelectionPageViewModel!.AdminUrl!);
                    // ParentWindowXaml is a static property, so it is set to the main window right
                    // before each Create call.
                    ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                    sPClaimsContext = await ClientApplicationContext.Create(AadClientId, claimsSettings).CreateSharePointContextAsync(urlSelectionPageViewModel!.AdminUrl!, cookies);
                    urlSelectionPageViewModel!.ArchiveSelectionVM!.SPClaimsContext = sPClaimsContext;
                    // If the context is null, NavigateToSharePointExplorerPage does nothing, and
                    // execution still continues to the repository context update below.
                    NavigateToSharePointExplorerPage(sPClaimsContext, urlSelectionPageViewModel!, true, ArchiveJobType.Office365);
                }
                else if (urlSelectionPageViewModel!.LoadRootSiteUrl())
                {
                    string[] cookies = urlSelectionPageViewModel!.ArchiveSelectionVM!.CalculateHubSitePath(urlSelectionPageViewModel!.RootSiteUrl!);
                    ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                    sPClaimsContext = await ClientApplicationContext.Create(AadClientId, claimsSettings).CreateSharePointContextAsync( urlSelectionPageViewModel!.RootSiteUrl!, cookies);
                    urlSelectionPageViewModel!.ArchiveSelectionVM!.SPClaimsContext = sPClaimsContext;
                    // A Web.ID of Guid.Empty means the site was not resolved. The page then shows
                    // the tenant and permission message and returns before RepoViewModel.Context
                    // is replaced. ArchiveSelectionVM.SPClaimsContext has already been set to this
                    // context one step earlier.
                    if (sPClaimsContext!.Web.ID != Guid.Empty)
                    {
                        NavigateToSharePointExplorerPage(sPClaimsContext, urlSelectionPageViewModel!, false, ArchiveJobType.SiteCollections);
                    }
                    else
                    {
                        urlSelectionPageViewModel!.LoadingProgressBar = false;
                        urlSelectionPageViewModel!.ShowMessageText = true;
                        urlSelectionPageViewModel!.MessageText = "Unable to connect the site. Ensure the user account and the site belongs to the same tenant and the user has permission to access the site.";
                        return;
                    }
                }
                else
                {
                    // With no site option chosen, the page shows the notification and returns
                    // before the repository context is replaced.
                    urlSelectionPageViewModel!.LoadingProgressBar = false;
                    Utilities.NotificationBoxHelper.OpenNotification("Enter a valid SharePoint site URL.", "Notification");
                    return;
                }
                // The repository context is updated after navigation. ManipulateUi
                // then runs with the context that was created.
                urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Context = sPClaimsContext;
                urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.ManipulateUi();
                urlSelectionPageViewModel = null;
            }
            catch (System.Exception ex)
            {
                // Errors are logged with an empty Guid and the view model class name as the
                // source. The progress bar keeps whatever state it had when the exception was
                // thrown.
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "UrlSelectionPageViewModel", "connectButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Builds the explorer page for a context and shows it in the flyout; a null context leaves
        /// the UI unchanged. The explorer view model is created from ArchiveSelectionVM and the job
        /// type, then receives the admin flag. It is stored both on
        /// ArchiveItemsViewModel.ExplorerViewModel and as the page's DataContext, so both refer to
        /// one instance.
        /// </summary>
        private void NavigateToSharePointExplorerPage(SPClaimsContext? sPClaimsContext, UrlSelectionPageViewModel urlSelectionPageViewModel, bool isSiteCollectionAdmin, ArchiveJobType archiveJobType)
        {
            try
            {
                if(sPClaimsContext is not null)
                {
                    var itemsToArchiveViewModel = urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.ArchiveItemsViewModel;
                    itemsToArchiveViewModel!.NewArchiveRepoVisibility = Visibility.Collapsed;
                    SharePointExplorerPage sharePointExplorerPage = new();
                    SharePointExplorerPageViewModel sharePointExplorerPageViewModel = new(urlSelectionPageViewModel!.ArchiveSelectionVM!, archiveJobType);
                    sharePointExplorerPageViewModel!.IsSiteCollectionAdmin = isSiteCollectionAdmin;
                    // The master list is given the same job type as the explorer view model, and
                    // its archive menu button is made visible.
                    sharePointExplorerPageViewModel!.MasterListViewModel!.IsArchiveJobType = archiveJobType;
                    sharePointExplorerPageViewModel!.MasterListViewModel!.ArchiveMenuButtonVisibility = Visibility.Visible;
                    itemsToArchiveViewModel!.ExplorerViewModel = sharePointExplorerPageViewModel;
                    sharePointExplorerPage!.DataContext = sharePointExplorerPageViewModel;
                    // The page is shown only after its DataContext is assigned, so it first
                    // appears already bound to its view model.
                    ShowInsideFlyout(sharePointExplorerPage!);
                }
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "UrlSelectionPageViewModel", "NavigateToSharePointExplorerPage", ex.Message);
            }
        }

        /// <summary>
        /// OneDrive counterpart of connectButton_Click, using its own settings file.
        /// IsOneDriveChecked selects AdminUrl with the admin flag and a OneDrive job; otherwise
        /// PersonalUrl is used for a PersonalSite job. This flow has no URL check and no Web.ID
        /// check, so the repository context is replaced whenever CreateSharePointContextAsync
        /// returns without throwing.
        /// </summary>
        private async void OneDriveConnectButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UrlSelectionPageViewModel? urlSelectionPageViewModel = DataContext as UrlSelectionPageViewModel;
                urlSelectionPageViewModel!.LoadingProgressBar = true;
                String claimsSettings = Path.Combine(Path.Combine(Product.CommonArchiveRepositoryFolderPath, urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Name!, "Settings"), "OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
                SPClaimsContext? sPClaimsContext = null;
                if (urlSelectionPageViewModel!.IsOneDriveChecked)
                {
                    String[] cookies = urlSelectionPageViewModel!.ArchiveSelectionVM!.CalculateHubSitePath(urlSelectionPageViewModel!.AdminUrl!);
                    ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                    sPClaimsContext = await ClientApplicationContext.Create(AadClientId, claimsSettings).CreateSharePointContextAsync(urlSelectionPageViewModel!.AdminUrl!, cookies);
                    urlSelectionPageViewModel!.ArchiveSelectionVM!.SPClaimsContext = sPClaimsContext;
                    NavigateToSharePointExplorerPage(sPClaimsContext, urlSelectionPageViewModel!, true, ArchiveJobType.OneDrive);
                }
                else
                {
                    String[] cookies = urlSelectionPageViewModel!.ArchiveSelectionVM!.CalculateHubSitePath(urlSelectionPageViewModel!.PersonalUrl!);
                    ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                    sPClaimsContext = await ClientApplicationContext.Create(AadClientId, claimsSettings).CreateSharePointContextAsync(urlSelectionPageViewModel!.PersonalUrl!, cookies);
                    urlSelectionPageViewModel!.ArchiveSelectionVM!.SPClaimsContext = sPClaimsContext;
                    NavigateToSharePointExplorerPage(sPClaimsContext, urlSelectionPageViewModel!, false, ArchiveJobType.PersonalSite);
                }
                urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Context = sPClaimsContext;
                urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.ManipulateUi();
                urlSelectionPageViewModel = null;
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "UrlSelectionPageViewModel", "OneDriveConnectButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Signs in again for SharePoint, writing the new sign-in to TempFolder under the Online
        /// file name. If AdminUrl or PersonalUrl differs from the current M365Context, the
        /// repository's settings file is replaced by the temporary one and the new user name is
        /// shown. Otherwise the temporary file is deleted.
        /// </summary>
        private async void changeUserSharePointButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UrlSelectionPageViewModel? urlSelectionPageViewModel = DataContext as UrlSelectionPageViewModel;
                String onlineFileName = "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3";
                String batchPath = Path.Combine(Core.Product.TempFolder, onlineFileName);
                ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                var m365Context = await ClientApplicationContext.Create(AadClientId, batchPath).CreateM365ContextAsync(Core.Product.OnlineScopes, false);
                if (m365Context is not null)
                {
                    // URLs are compared ignoring case. For example, if the current and new
                    // AdminUrl differ only in letter case and PersonalUrl matches, the else branch
                    // runs and the new sign-in is discarded.
                    if (!String.Equals(urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context!.AdminUrl!, m365Context!.AdminUrl!, StringComparison.InvariantCultureIgnoreCase) || !String.Equals(urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context!.PersonalUrl!, m365Context!.PersonalUrl!, StringComparison.InvariantCultureIgnoreCase))
                    {
                        urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context = m365Context;
                        // Reading IsAdmin evaluates the property and discards the result; the
                        // value is not used in this method.
                        Boolean _ = m365Context!.IsAdmin;
                        String claimsSettings = Path.Combine(Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Name!, "Settings"), onlineFileName);
                        // File.Delete does not throw when the file is absent, so this step also
                        // works before any settings file exists. It must come first, because
                        // File.Move throws if the destination already exists.
                        File.Delete(claimsSettings);
                        File.Move(batchPath, claimsSettings);
                        urlSelectionPageViewModel!.UserName = m365Context!.UserName!;
                        urlSelectionPageViewModel!.ShowMessageText = true;
                        urlSelectionPageViewModel!.MessageText = $"The user context is changed '{m365Context!.UserName}' successfully.";
                    }
                    else
                    {
                        File.Delete(batchPath);
                    }
                }
                urlSelectionPageViewModel = null;
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "UrlSelectionPageViewModel", "changeUserSharePointButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Same flow as changeUserSharePointButton_Click, but it uses OneDriveScopes and the
        /// OneDrive file name, which is the name OneDriveConnectButton_Click passes to Create.
        /// </summary>
        private async void changeUserOneDriveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UrlSelectionPageViewModel? urlSelectionPageViewModel = DataContext as UrlSelectionPageViewModel;
                String onlineFileName = "OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3";
                String batchPath = Path.Combine(Core.Product.TempFolder, onlineFileName);
                ClientApplicationContext.ParentWindowXaml = System.Windows.Application.Current.MainWindow as MainWindow;
                var m365Context = await ClientApplicationContext.Create(AadClientId, batchPath).CreateM365ContextAsync(Core.Product.OneDriveScopes, false);
                if (m365Context is not null)
                {
                    if (!String.Equals(urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context!.AdminUrl!, m365Context!.AdminUrl!, StringComparison.InvariantCultureIgnoreCase) || !String.Equals(urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context!.PersonalUrl!, m365Context!.PersonalUrl!, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // M365Context on ArchiveSelectionVM is shared by both change-user
                        // handlers. Each compares against it and overwrites it, so a change made
                        // here also affects the next comparison in the SharePoint handler.
                        urlSelectionPageViewModel!.ArchiveSelectionVM!.M365Context = m365Context;
                        Boolean _ = m365Context!.IsAdmin;
                        String claimsSettings = Path.Combine(Path.Combine(Core.Product.CommonArchiveRepositoryFolderPath, urlSelectionPageViewModel!.ArchiveSelectionVM!.RepoViewModel!.Name!, "Settings"), onlineFileName);
                        File.Delete(claimsSettings);
                        File.Move(batchPath, claimsSettings);
                        urlSelectionPageViewModel!.UserName = m365Context!.UserName!;
                        urlSelectionPageViewModel!.ShowMessageText = true;
                        urlSelectionPageViewModel!.MessageText = $"The user context is changed '{m365Context!.UserName}' successfully.";
                    }
                    else
                    {
                        // When the URLs are unchanged, the new sign-in is dropped and the stored
                        // settings file stays as it was.
                        File.Delete(batchPath);
                    }
                }
                urlSelectionPageViewModel = null;
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "UrlSelectionPageViewModel", "changeUserOneDriveButton_Click", ex.Message);
            }
        }
    }
}
