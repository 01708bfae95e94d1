/*
 * Hosts the application shell: a frame for full pages, a flyout for side pages, the window's
 * minimize, maximize and close buttons, and a file watcher whose events go to the current page. A
 * sidebar click maps an item name to a page and prepares that page's view model for the search,
 * settings or restore pages. It then syncs the archive repository path and navigates the frame.
 * Frame navigation events track the current and previous page and decide whether the back/forward
 * journal is kept. The watcher is set up on load, pointed at the current page's listener folder
 * after each render, and disposed on unload.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Navigation;
using Core;
using Core.Restore.Models;
using Manager.Pages;
using Manager.Utilities;
using Manager.ViewModel;

namespace Manager
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, ICoreNavigation
    {                
        /// <summary>
        /// Resize border used while the window is normal or minimized; see OnStateChanged.
        /// </summary>
        private readonly Thickness restored;
        /// <summary>
        /// Resize border used while maximized; it matches the dependency property's default of 5.
        /// </summary>
        private readonly Thickness maximized;
        /// <summary>
        /// One watcher serves the whole window. It is created here, wired in
        /// SetupFileSystemWatcher, enabled in mainFrame_ContentRendered and disposed in
        /// ReleaseFileSystemWatcher.
        /// </summary>
        private readonly FileSystemWatcher fileSystemWatcher;
        /// <summary>
        /// Page shown before currentContent; mainFrame_Navigated shifts it on every navigation.
        /// </summary>
        private ContentPage lastContent;
        /// <summary>
        /// Page now in the frame, or null if the frame's content is not a ContentPage; OnChanged
        /// and mainFrame_ContentRendered read it to find a file listener.
        /// </summary>
        private ContentPage currentContent;

        public MainWindow()
        {
            this.InitializeComponent();

            this.restored = new Thickness(1);
            this.maximized = new Thickness(5);
            // Registers this window as the navigation target, so other code can reach Navigate,
            // ShowInsideFlyout and CloseFlyout through it.
            NavigationHelper.Current = this;
            // Only created here; events stay off until a page with a listener folder renders.
            this.fileSystemWatcher = new FileSystemWatcher();
        }

        #region EVENTS HANDLER
        private void OnExitClicked(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void OnMaximizeClicked(object sender, RoutedEventArgs e)
        {
            if (this.WindowState == WindowState.Normal)
            {     
                this.WindowState = WindowState.Maximized;
            }
            else
            {
                this.WindowState = WindowState.Normal;
            }
        }

        private void OnMinimizeClicked(object sender, RoutedEventArgs e)
        {
            this.WindowState = WindowState.Minimized;
        }

        private void GoBackClicked(object sender, RoutedEventArgs e)
        {
            var service = this.mainFrame.NavigationService;

            // The guard keeps GoBack from being called on an empty back journal, which the back
            // button could otherwise trigger.
            if (service.CanGoBack)
            {
                service.GoBack();
            }
        }

        private void GoNextClicked(object sender, RoutedEventArgs e)
        {            
            var service = this.mainFrame.NavigationService;
            if (service.CanGoForward)
            {
                service.GoForward();
            }
        }

        /// <summary>
        /// Bound from the window template, so changing it on state change resizes the drag border
        /// without restyling.
        /// </summary>
        public Thickness ResizeBorderThickness
        {
            get { return (Thickness)this.GetValue(ResizeBorderThicknessProperty); }
            set { this.SetValue(ResizeBorderThicknessProperty, value); }
        }

        public static readonly DependencyProperty ResizeBorderThicknessProperty =
            DependencyProperty.Register(nameof(ResizeBorderThickness), typeof(Thickness), typeof(MainWindow),
                new PropertyMetadata(new Thickness(5)));

        /// <summary>
        /// Maximized gives 5, any other state gives 1. For example, maximizing then restoring the
        /// window sets 5 and then 1.
        /// </summary>
        private void OnStateChanged(object sender, EventArgs e)
        {
            if (this.WindowState == WindowState.Maximized)
            {
                this.ResizeBorderThickness = maximized;
            }
            else
            {
                this.ResizeBorderThickness = restored;
            }
        }
        #endregion

        #region ICoreNavigation
        /// <summary>
        /// Closes any open flyout before navigating, so a full page never appears with a stale side
        /// panel over it.
        /// </summary>
        public void Navigate(ContentPage page)
        {
            this.CloseFlyout();
            this.mainFrame.Navigate(page);
        }

        public void ShowInsideFlyout(ContentPage page)
        {            
            this.flyoutControl.OpenPage(page);
        }

        public void CloseFlyout()
        {
            this.flyoutControl.Close();
        }

        #endregion
        
        /// <summary>
        /// Exposes the frame's service so callers can navigate or inspect the journal without
        /// touching mainFrame.
        /// </summary>
        public NavigationService MainNavigationService => this.mainFrame.NavigationService;

        /// <summary>
        /// Setup that needs the loaded window. Any exception is logged and not rethrown, and the
        /// steps after the failing one are skipped, including the splash screen.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Gives the client application context this window, so it has a parent window to
                // use.
                Pelvera.SharePoint.Core.ClientApplicationContext.ParentWindowXaml = this;
                if (Product.EvalType == EvalTypes.Evaluation)
                {
                    Title = "Dockit Archiver (Evaluation Version)";
                }

                // Makes sure the folder Restore\Settings exists under the common user data folder
                // before any restore code reads or writes settings there.
                string restoreSettingFolder = Path.Combine(Product.CommonUserDataFolderPath, $"Restore", "Settings");
                
                Core.FileSystem.FileSystemHandler.CreateHandler().CreateDirectory(restoreSettingFolder);
                                                
                // Subscribes the watcher's handlers but leaves it disabled, since no page has
                // supplied a folder yet.
                this.SetupFileSystemWatcher();

                (this.DataContext as MainViewModel).StatusText = "Ready";                
                
                // ShowDialog blocks here until the splash window closes.
                var splashWindow = new SplashScreen();
                splashWindow.ShowDialog();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(Window_Loaded), ex.Message);
            }

                
        }

        /// <summary>
        /// Async void because it is a routed event handler. All failures are caught and logged,
        /// because an exception escaping an async void method cannot be observed by the caller.
        /// </summary>
        public async void AppSideBar_SideBarItemClicked(object sender, RoutedEventArgs e)
        {         
            try
            {
                // Only events whose OriginalSource is an AppSideBarItem are handled; others are
                // ignored.
                if (e.OriginalSource is AppSideBarItem sideBarItem)
                {
                    var page = this.RetrieveContentPageFrom(sideBarItem.ItemName);

                    if (page is SearchPage)
                    {
                        (page.DataContext as SearchPageViewModel).IsItInsideFlyout = false;
                    }
                    else if (page is SettingsPage)
                    {
                        // The settings page shows its folder hyperlink only when the common
                        // archive repository folder does not exist. Otherwise the hyperlink is
                        // hidden and the folder path field is validated again.
                        var settingsView = ContentPageHelper.GetViewModel<SettingsPage, SettingsPageViewModel>();

                        if (!Directory.Exists(Product.CommonArchiveRepositoryFolderPath))
                        {
                            settingsView.ShowHyperLink = true;
                        }
                        else
                        {
                            settingsView.ShowHyperLink = false;
                            settingsView.IsFormPathValid(nameof(SettingsPageViewModel.CommonArchiveFolderPath));
                        }
                    }
                    else if (page is RestoreHomePage)
                    {
                        // A restore home view model is reused if its ItemsToRestoreViewModel is
                        // set; otherwise a fresh one is built from the current restore settings.
                        RestoreSettings settings = Product.RestoreSettings;

                        RestoreHomePageViewModel restoreHomeViewModel = null;
                        var restoreHomeView = ContentPageHelper.GetViewModel<RestoreHomePage, RestoreHomePageViewModel>();
                        if (restoreHomeView.ItemsToRestoreViewModel == null)
                        {
                            restoreHomeViewModel = new RestoreHomePageViewModel(settings);
                        }
                        else
                        {
                            restoreHomeViewModel = restoreHomeView;
                        }

                        try
                        {
                            // Checks the restore workspace lock on the UI dispatcher and stores
                            // the result in IsRestoreJobRun. A failure is logged and the page is
                            // still prepared.
                            await Application.Current.Dispatcher.BeginInvoke(
                            () =>
                            {
                                var restoreWorkspace = restoreHomeViewModel.Workspace;
                                
                                restoreHomeViewModel.IsRestoreJobRun = restoreWorkspace.IsLocked();
                            });
                        }
                        catch (Exception ex)
                        {                            
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(AppSideBar_SideBarItemClicked), "IsRestoreJobRun", ex.Message);
                        }
                        // The history view model is rebuilt on every visit to the restore page, so
                        // earlier history state is dropped.
                        restoreHomeViewModel.RestoreHistoryViewModel = new RestoreHistoryViewModel();

                        restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems = new HistoryItemsViewModel();
                        restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.LoadHistoriesAsync();
                        restoreHomeViewModel.RestoreHistoryViewModel.Actions.Add(restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems);
                        // A non-null, non-empty RestoreHistories list marks the panel as having
                        // items and clears the info text. A null or empty list clears the title
                        // and shows "No histories available".
                        if (restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.RestoreHistories != null && restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.RestoreHistories.Count > 0)
                        {
                            restoreHomeViewModel.RestoreHistoryViewModel.HasItems = true;
                            restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.HasItems = true;
                            restoreHomeViewModel.RestoreHistoryViewModel.Info = string.Empty;
                        }
                        else
                        {
                            restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.Title = string.Empty;
                            restoreHomeViewModel.RestoreHistoryViewModel.HistoryItems.HasItems = false;
                            restoreHomeViewModel.RestoreHistoryViewModel.Info = "No histories available";
                        }

                        page.DataContext = restoreHomeViewModel;
                        // The sidebar's restore badge shows the number of items queued for
                        // restore.
                        AppSideBarHelper.RestoreItem.BadgeText = ((RestoreHomePageViewModel)page.DataContext).ItemsToRestoreViewModel.RestoreItems.Count;                      
                    }

                    // Selecting the page already shown does not navigate again, so the frame's
                    // journal gets no duplicate entry.
                    if (page != this.currentContent)
                    {
                        // If the archive folder in general settings differs from the repository
                        // path, ignoring case, the repository path is updated and the home page
                        // reloads its repositories before navigation.
                        if (!string.Equals(Product.GeneralSettings.CommonArchiveFolderPath, Product.CommonArchiveRepositoryFolderPath, StringComparison.InvariantCultureIgnoreCase))
                        {
                            Product.CommonArchiveRepositoryFolderPath = Product.GeneralSettings.CommonArchiveFolderPath;

                            await ContentPageHelper.GetViewModel<HomePage, HomePageViewModel>().LoadReposAsync();
                        }
                        
                        // Navigates the frame directly rather than through Navigate, so an open
                        // flyout is left as it is.
                        this.mainFrame.Navigate(page);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(AppSideBar_SideBarItemClicked), ex.Message);
            }
        }

        /// <summary>
        /// Maps a sidebar item name to its page. Any name not listed, including null, falls back to
        /// the home page.
        /// </summary>
        private ContentPage RetrieveContentPageFrom(string itemName)
        {
            switch (itemName)
            {
                case nameof(NavigationPage.Home):
                    return ContentPageHelper.GetOrCreatePage<HomePage>();
                case nameof(NavigationPage.Settings):
                    return ContentPageHelper.GetOrCreatePage<SettingsPage>();
                case nameof(NavigationPage.Restore):
                    return ContentPageHelper.GetOrCreatePage<RestoreHomePage>();
                case nameof(NavigationPage.Search):
                    return ContentPageHelper.GetOrCreatePage<SearchPage>();
                case nameof(NavigationPage.Help):
                    return ContentPageHelper.GetOrCreatePage<HelpPage>();               
                case nameof(NavigationPage.Developer):
                    return ContentPageHelper.GetOrCreatePage<DeveloperDashboard>();                    
                default:
                    return ContentPageHelper.GetOrCreatePage<HomePage>();
            }
        }

        /// <summary>
        /// Removes back entries one at a time until RemoveBackEntry returns null, which means the
        /// back journal is empty.
        /// </summary>
        private void ClearNavigationJournal()
        {
            if (this.mainFrame.CanGoBack || this.mainFrame.CanGoForward)
            {
                JournalEntry entry = null;
                do
                {
                    entry = this.mainFrame.RemoveBackEntry();

                } while (entry != null);
            }
        }

        /// <summary>
        /// Created and Changed events both go to OnChanged, as do Deleted events. Renamed events
        /// are not subscribed.
        /// </summary>
        private void SetupFileSystemWatcher()
        {
            this.fileSystemWatcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.LastWrite | NotifyFilters.LastAccess;
            this.fileSystemWatcher.Filter = "";
            this.fileSystemWatcher.Created += this.OnChanged;
            this.fileSystemWatcher.Changed += this.OnChanged;
            this.fileSystemWatcher.Deleted += this.OnChanged;
            this.fileSystemWatcher.Error += this.OnErrorRaised;
            // Raising stays off here; mainFrame_ContentRendered turns it on once a Path is known.
            this.fileSystemWatcher.EnableRaisingEvents = false;           
        }

        private void ReleaseFileSystemWatcher()
        {
            this.fileSystemWatcher.EnableRaisingEvents = false;
            this.fileSystemWatcher.Dispose();
        }

        /// <summary>
        /// Watcher errors are shown to the user and also logged.
        /// </summary>
        private void OnErrorRaised(object sender, ErrorEventArgs e)
        {
            var ex = e.GetException();
            NotificationBoxHelper.OpenNotification(ex.Message, "Error");
            ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(OnErrorRaised), ex.Message);
        }

        /// <summary>
        /// FileSystemWatcher raises this on a worker thread, not the UI thread. Created and Changed
        /// both map to the page's created callback, and Deleted maps to its deleted callback.
        /// Nothing is forwarded if the current page is not a listener.
        /// </summary>
        private void OnChanged(object sender, FileSystemEventArgs e)
        {
            var sink = this.currentContent as IWorkerFileListener;
            if (sink != null)
            {
                if (e.ChangeType == WatcherChangeTypes.Created
                || e.ChangeType == WatcherChangeTypes.Changed)
                {
                    sink.OnWorkerFileCreatedAsync(e.FullPath);
                }
                else if (e.ChangeType == WatcherChangeTypes.Deleted)
                {
                    sink.OnWorkerFileDeletedAsync(e.FullPath);
                }
            }
        }

        /// <summary>
        /// Keeps the previous page in lastContent and the new one in currentContent. A
        /// non-ContentPage target leaves currentContent null.
        /// </summary>
        private void mainFrame_Navigated(object sender, NavigationEventArgs e)
        {
            this.lastContent = this.currentContent;
            this.currentContent = e.Content as ContentPage;
        }

        /// <summary>
        /// Reads currentContent, which mainFrame_Navigated sets. Pages with a session-based
        /// lifetime keep the journal and mirror back/forward availability. Other pages clear the
        /// back journal and disable both buttons.
        /// </summary>
        private void OnNavigatedHandler(object sender, NavigationEventArgs e)
        {
            var viewModel = this.DataContext as MainViewModel;
            var service = this.mainFrame.NavigationService;
            if (this.currentContent.SessionBasedLifetime)
            {                
                viewModel.CanBack = service.CanGoBack;
                viewModel.CanNext = service.CanGoForward;
               
            }
            else
            {                
                this.ClearNavigationJournal();                
                viewModel.CanBack = false;
                viewModel.CanNext = false;                
            }
        }

        /// <summary>
        /// A new restore items page is built on each call. Its view model wraps the shared restore
        /// home view model and is shown in the flyout, and the notification area is reset to its
        /// default view model.
        /// </summary>
        private void OpenRestoreItemsPage(object sender, RoutedEventArgs e)
        {

            var restoreItemsView = new RestoreItemsPage();
            var restoreItemsViewModel = new RestoreItemsPageViewModel(ContentPageHelper.GetViewModel<RestoreHomePage, RestoreHomePageViewModel>());

            restoreItemsView.DataContext = restoreItemsViewModel;

            this.flyoutControl.OpenPage(restoreItemsView);
            (this.DataContext as MainViewModel).NotificationViewModel = new DefaultNotificationViewModel();
        }

        /// <summary>
        /// Points the watcher at the current page's listener folder, using the page's filter, only
        /// when that folder exists and differs from the watched path, ignoring case. For example,
        /// two visits to the same folder configure the watcher once. Moving to a page that is not a
        /// listener leaves the watcher where it was, and OnChanged then forwards nothing.
        /// </summary>
        private void mainFrame_ContentRendered(object sender, EventArgs e)
        {
            try
            {
                var sink = this.currentContent as IWorkerFileListener;
                if (sink != null && Directory.Exists(sink.ListenerLocation) && sink != null && !string.Equals(this.fileSystemWatcher.Path, sink.ListenerLocation, StringComparison.InvariantCultureIgnoreCase))
                {
                    this.fileSystemWatcher.Path = sink.ListenerLocation;
                    this.fileSystemWatcher.Filter = sink.ListenerFilter;
                    this.fileSystemWatcher.EnableRaisingEvents = true;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(mainFrame_ContentRendered), ex.Message);
            }
        }

        /// <summary>
        /// Stops and disposes the watcher when the window unloads.
        /// </summary>
        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            this.ReleaseFileSystemWatcher();
        }

        /// <summary>
        /// Shows the network credential dialog modally, owned by the main window. If the dialog
        /// sets CloseWindow, the settings hyperlink is hidden and the archive folder path is
        /// validated again, as in the settings branch above.
        /// </summary>
        private void OpenPermissionItems_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MainWindow parentWindow = Application.Current.MainWindow as MainWindow;
                SettingsPageViewModel spViewWModel = ContentPageHelper.GetViewModel<SettingsPage, SettingsPageViewModel>();

                var credentialWindow = new Manager.Dialogs.NetworkCredentialDialog();
                var networkCredentialViewWModel = new NetworkCredentialDialogViewModel();
                credentialWindow.Owner = parentWindow;
                credentialWindow.DataContext = networkCredentialViewWModel;
                credentialWindow.ShowDialog();

                if (networkCredentialViewWModel.CloseWindow)
                {
                    spViewWModel.ShowHyperLink = false;
                    spViewWModel.IsFormPathValid(nameof(SettingsPageViewModel.CommonArchiveFolderPath));
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(MainWindow), nameof(OpenPermissionItems_Click), ex.Message);
            }
        }       
    }
}
