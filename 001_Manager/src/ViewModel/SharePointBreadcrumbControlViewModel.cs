/*
 * Keeps the breadcrumb trail for the SharePoint explorer page and turns a click on any trail entry
 * into a load request on the parent page's MasterListViewModel. The AddToCollection overloads
 * append entries for webs, lists, folders or plain names on thread-pool threads, under syncRoot.
 * The constructor registers that lock with WPF, so bound views can read the collection safely.
 * ItemOpenCommand cuts the trail back to the clicked entry and then loads that location by its
 * category. UpCommand opens the second-to-last entry, and ReloadCommand reopens the last. Each
 * SharePointBreadcrumbItemViewModel copies its display fields from the cached web, list, folder or
 * list-view item it is built from.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Core;
using Core.Archive.Models;
using Core.ViewModel;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    /// <summary>
    /// The commands dereference parentViewModel, so only an instance built with the explorer
    /// constructor can open entries; the parameterless constructor leaves it null.
    /// </summary>
    public class SharePointBreadcrumbControlViewModel : ViewModelBase
    {
        #region Fields
        /// <summary>
        /// Gives access to MasterListViewModel, which loads locations, and to RepoName and
        /// ArchiveSelectionPageVM, which drive the reconnect branch of ItemOpenCommand.
        /// </summary>
        private readonly SharePointExplorerPageViewModel parentViewModel;
        /// <summary>
        /// The trail is ordered from the root at index 0 to the current location at the end. Adds
        /// and clears lock syncRoot.
        /// </summary>
        private ObservableCollection<SharePointBreadcrumbItemViewModel> items;
        private ObservableCollection<SharePointBreadcrumbItemViewModel> rootItems;
        private SharePointBreadcrumbItemViewModel currentItem;
        private bool backButtonEnable;
        private bool forwardButtonEnable;
        private System.Windows.Media.Imaging.BitmapSource rootItemIcon;
        private RelayCommand forwardCommand;
        private RelayCommand upCommand;
        private RelayCommand backCommand;
        private RelayCommand itemOpenCommand;
        private readonly object syncRoot = new object();    
        /// <summary>
        /// rootItems has its own lock, so updates to it never wait on the breadcrumb trail.
        /// </summary>
        private readonly object rootSyncRoot = new object();
        /// <summary>
        /// Starts true, and is later recomputed as "more than one entry in the trail" after each
        /// add or open.
        /// </summary>
        private bool upCommandEnabled = true;
        private RelayCommand reloadCommand;
        private string currentPath;
        #endregion

        #region Constructor
        /// <summary>
        /// Both collections are registered with BindingOperations before anything can add to them.
        /// WPF then takes the matching lock when it reads a collection that is changed from a
        /// background thread.
        /// </summary>
        public SharePointBreadcrumbControlViewModel()
        {
            items = new ObservableCollection<SharePointBreadcrumbItemViewModel>();
            BindingOperations.EnableCollectionSynchronization(items, syncRoot);
            rootItems = new ObservableCollection<SharePointBreadcrumbItemViewModel>();
            BindingOperations.EnableCollectionSynchronization(rootItems, rootSyncRoot);
        }

        /// <summary>
        /// Chains to the parameterless constructor so the collections and their synchronization
        /// exist before the parent reference is stored.
        /// </summary>
        public SharePointBreadcrumbControlViewModel(SharePointExplorerPageViewModel explorerViewModel) : this()
        {
            parentViewModel = explorerViewModel;
        }
        #endregion
        
        #region Properties
        public string CurrentPath
        {
            get
            {
                return currentPath;
            }
            set
            {
                currentPath = value;
                this.OnPropertyChanged("CurrentPath");
            }
        }

        public SharePointExplorerPageViewModel ExplorerViewModel
        {
            get
            {
                return parentViewModel;
            }
        }
        public ObservableCollection<SharePointBreadcrumbItemViewModel> Items
        {
            get
            {
                return items;
            }
            set
            {
                items = value;
                this.OnPropertyChanged("Items");
            }
        }
        public ObservableCollection<SharePointBreadcrumbItemViewModel> RootItems
        {
            get
            {
                return rootItems;
            }
            set
            {
                rootItems = value;
                this.OnPropertyChanged("RootItems");
            }
        }
        public SharePointBreadcrumbItemViewModel CurrentItem
        {
            get
            {
                return currentItem;
            }
            set
            {
                currentItem = value;
                this.OnPropertyChanged("CurrentItem");
            }
        }
        public bool BackButtonEnable
        {
            get
            {
                return backButtonEnable;
            }
            set
            {
                backButtonEnable = value;
                this.OnPropertyChanged("BackButtonEnable");
            }
        }
        public bool ForwardButtonEnable
        {
            get
            {
                return forwardButtonEnable;
            }
            set
            {
                forwardButtonEnable = value;
                this.OnPropertyChanged("ForwardButtonEnable");
            }
        }
        public System.Windows.Media.Imaging.BitmapSource RootItemIcon
        {
            get
            {
                return rootItemIcon;
            }
            set
            {
                rootItemIcon = value;
                this.OnPropertyChanged("RootItemIcon");
            }
        }

        #endregion

        #region Commands
        /// <summary>
        /// Forward, Up and Back all route through HandleNavigation with their direction. Each
        /// command is created on first access and then reused.
        /// </summary>
        public ICommand ForwardCommand
        {
            get
            {
                return forwardCommand ?? (forwardCommand = new RelayCommand(vm =>
                {
                    HandleNavigation(NavigationDirection.Forward);
                }));
            }
        }
        public ICommand UpCommand
        {
            get
            {
                return upCommand ?? (upCommand = new RelayCommand(vm =>
                {
                    HandleNavigation(NavigationDirection.Up);
                }));
            }
        }
        public ICommand BackCommand
        {
            get
            {
                return backCommand ?? (backCommand = new RelayCommand(vm =>
                {
                    HandleNavigation(NavigationDirection.Back);
                }));
            }
        }
        /// <summary>
        /// The parameter must be a SharePointBreadcrumbItemViewModel; any other argument, including
        /// null, does nothing. Entries after the clicked one are removed first, and then the
        /// location is loaded.
        /// </summary>
        public ICommand ItemOpenCommand
        {
            get
            {
                return itemOpenCommand ?? (itemOpenCommand = new RelayCommand(async obj =>
                {
                    if (obj is SharePointBreadcrumbItemViewModel)
                    {
                        var item = obj as SharePointBreadcrumbItemViewModel;
                        var lastItem = items.LastOrDefault();
                        // Pops from the end until the clicked entry is last, comparing with
                        // Equals. For example, with [Site, List, Folder], opening List removes
                        // Folder and leaves two entries. If the entry is not in the trail, the
                        // loop empties it entirely.
                        while (lastItem != null && !item.Equals(lastItem))
                        {
                            items.Remove(lastItem);
                            lastItem = items.LastOrDefault();
                        }
                        // With one entry left (the root) Up is disabled; with two or more it is
                        // enabled.
                        UpCommandEnabled = items.Count > 1;
                        // Site and Web entries share a branch. The web constructor picks between
                        // these two categories by IsRootWeb.
                        if (item.ItemCategory == SharePointItemCategory.Site || item.ItemCategory == SharePointItemCategory.Web)
                        {
                            var rootUrl = GetRootUrl();
                            // An empty root URL means there is no selection page, no M365 context,
                            // or no admin URL. The web is then reloaded directly.
                            if (!string.IsNullOrEmpty(rootUrl))
                            {
                                // Only a site whose URL equals the admin URL, ignoring case,
                                // triggers a full reconnect. A different site under a tenant
                                // context gets the plain reload.
                                if (string.Equals(rootUrl, item.AssociatedWeb.Url, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    // The settings file sits in the repository's Settings folder
                                    // under the common archive path. It is passed to
                                    // ClientApplicationContext.Create together with the
                                    // application id.
                                    var clientBinContextPath = Path.Combine(Path.Combine(Product.CommonArchiveRepositoryFolderPath, parentViewModel.RepoName, "Settings"), "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");
                                    var clientContext = ClientApplicationContext.Create("<app-id>", clientBinContextPath);
                                    // The scopes for the admin URL are passed to
                                    // CreateSharePointContextAsync. The resulting context is then
                                    // used to read the site collection properties.
                                    string[] credentials = parentViewModel.MasterListViewModel.GetSiteCollectionScopes(rootUrl);
                                    var context = await clientContext.CreateSharePointContextAsync(rootUrl, credentials);                                    
                                    var sites = await parentViewModel.MasterListViewModel.LoadSiteCollectionPropertiesAsync(context);
                                    // The job type is set to SiteCollections before the tree is handled.
                                    // This lets the tree handler see the new job type while it
                                    // processes the sites.
                                    parentViewModel.MasterListViewModel.IsArchiveJobType = ArchiveJobType.SiteCollections;
                                    await parentViewModel.MasterListViewModel.LoadSiteCollectionAsync(sites);
                                }                                
                                else
                                {
                                    await parentViewModel.MasterListViewModel.LoadAsync(item.AssociatedWeb, false);
                                }
                            }
                            else
                            {
                                await parentViewModel.MasterListViewModel.LoadAsync(item.AssociatedWeb, false);
                            }
                        }
                        else if (item.ItemCategory == SharePointItemCategory.List)
                        {
                            // Lists and folders load through their cached objects. These are set
                            // only by the list and folder constructors of the entry view model.
                            await parentViewModel.MasterListViewModel.LoadAsync(item.AssociatedList, false);
                        }
                        else if (item.ItemCategory == SharePointItemCategory.Folder)
                        {
                            await parentViewModel.MasterListViewModel.LoadAsync(item.AssociatedFolder, false);
                        }
                        else if (item.ItemCategory == SharePointItemCategory.Team)
                        {
                            // Team entries carry no cached object; the teams view is loaded
                            // without arguments.
                            await parentViewModel.MasterListViewModel.LoadTeamsAsync();
                        }
                    }
                }));
            }
        }

        /// <summary>
        /// Returns string.Empty rather than null when any link in the chain is missing, so callers
        /// need only an IsNullOrEmpty check.
        /// </summary>
        private string GetRootUrl() => parentViewModel.ArchiveSelectionPageVM?.M365Context?.AdminUrl ?? string.Empty;

        /// <summary>
        /// This is a bindable flag kept beside UpCommand. The command itself is created without a
        /// can-execute check, so views must bind to this flag to disable the button.
        /// </summary>
        public bool UpCommandEnabled
        {
            get
            {
                return upCommandEnabled;
            }
            set
            {
                upCommandEnabled = value;
                this.OnPropertyChanged("UpCommandEnabled");
            }
        }

        /// <summary>
        /// Reopens the last entry through ItemOpenCommand. Since that entry is already last, the
        /// truncation loop removes nothing and only the load runs again. An empty trail does
        /// nothing.
        /// </summary>
        public ICommand ReloadCommand
        {
            get
            {
                return reloadCommand ?? (reloadCommand = new RelayCommand(obj =>
                {
                    var item = items.LastOrDefault();
                    if (item != null)
                    {
                        ItemOpenCommand.Execute(item);
                    }
                }));
            }
        }
        #endregion 

        #region Methods

        internal Task AddToCollection(SPWebCache web)
        {
            // The add runs on a thread-pool thread. The WPF view can still observe it because the
            // collection was registered for cross-thread synchronization in the constructor. The
            // entry is added under syncRoot, as in ClearCollection.
            return Task.Run(() =>
            {
                var item = new SharePointBreadcrumbItemViewModel(this, web);
                lock (syncRoot)
                {
                    items.Add(item);
                }
                // Count and the last entry are read after the lock is released. If another add
                // runs between these steps, CurrentItem reflects whichever entry is last at that
                // moment.
                UpCommandEnabled = items.Count > 1;
                CurrentItem = items.LastOrDefault();
            }
            );
        }
        /// <summary>
        /// Makes an entry with only a name and a category, with no cached web, list or folder.
        /// Opening it works only for categories that ItemOpenCommand handles without those objects,
        /// such as Team.
        /// </summary>
        internal Task AddToCollection(string displayName, SharePointItemCategory itemCatogory)
        {
            return Task.Run(() =>
            {
                var item = new SharePointBreadcrumbItemViewModel(this, displayName, itemCatogory);
                lock (syncRoot)
                {
                    items.Add(item);
                }
                UpCommandEnabled = items.Count > 1;
                CurrentItem = items.LastOrDefault();
            }
            );
        }
        /// <summary>
        /// A list entry also carries the list's parent web, taken from the list constructor of the
        /// entry view model.
        /// </summary>
        internal Task AddToCollection(SPListCache list)
        {
            return Task.Run(() =>
            {
                var item = new SharePointBreadcrumbItemViewModel(this, list);
                lock (syncRoot)
                {
                    items.Add(item);
                }
                UpCommandEnabled = items.Count > 1;
                CurrentItem = items.LastOrDefault();
            }
            );
        }
        /// <summary>
        /// A folder entry carries its folder, its containing list and that list's parent web.
        /// </summary>
        internal Task AddToCollection(SPFolderCache folder)
        {
            return Task.Run(() =>
            {
                var item = new SharePointBreadcrumbItemViewModel(this, folder);
                lock (syncRoot)
                {
                    items.Add(item);
                }
                UpCommandEnabled = items.Count > 1;
                CurrentItem = items.LastOrDefault();
            }
            );
        }
        /// <summary>
        /// Runs synchronously on the caller's thread under the same lock as the adds.
        /// UpCommandEnabled and CurrentItem keep their previous values until the next add.
        /// </summary>
        internal void ClearCollection()
        {
            lock (syncRoot)
            {
                items.Clear();
            }
        }


        #endregion

        #region Helpers
        private enum NavigationDirection
        {
            Back, Forward, Up
        }
        /// <summary>
        /// Only the Up direction has a branch with statements here.
        /// </summary>
        private void HandleNavigation(NavigationDirection direction)
        {
            switch (direction)
            {
                case NavigationDirection.Back:
                case NavigationDirection.Forward:
                    break;
                case NavigationDirection.Up:
                    int itemsCount = items.Count;
                    // Picks index Count-2, the parent of the current entry. With 3 entries this is
                    // index 1. With 1 entry it is index -1, and with 0 entries index -2;
                    // ElementAtOrDefault returns null for both, so Up is disabled.
                    var item = items.ElementAtOrDefault(itemsCount - (1 + 1));
                    if (item != null)
                    {
                        // Opening the parent goes through the same truncation as a click, so the
                        // current entry is removed from the trail.
                        ItemOpenCommand.Execute(item);
                    }
                    else
                    {
                        UpCommandEnabled = false;
                    }
                    break;
            }
        }
        #endregion

    }

    /// <summary>
    /// One breadcrumb entry, which can also hold child entries. The public constructors differ in
    /// which cached object they take. Which of AssociatedWeb, AssociatedList and AssociatedFolder
    /// are non-null depends on the constructor used.
    /// </summary>
    public class SharePointBreadcrumbItemViewModel : ViewModelBase
    {
        #region Fields
        /// <summary>
        /// Locks the Children collection. Each entry has its own lock, separate from the control's
        /// syncRoot.
        /// </summary>
        private readonly object syncRoot = new object();
        private string listGuid = string.Empty;
        private string displayName = string.Empty;
        private string internalName = string.Empty;
        private string targetUrl = string.Empty;
        private string sourceUrl = string.Empty;
        private string siteUrl = string.Empty;
        private Guid uniqueId;
        private Task<string> serverRelativeUrl;
        private string imageUrl;
        private string userID;
        private string loginName;
        private System.DateTime lastItemModifiedDate;
        /// <summary>
        /// Every public constructor overwrites this default, either with a passed category or one
        /// derived from the cached object.
        /// </summary>
        private SharePointItemCategory itemCategory = SharePointItemCategory.Site;
        private ObservableCollection<SharePointBreadcrumbItemViewModel> children;
        private int selectedIndex;
        private string userName;
        private string personalUrl;
        private string validationMsg = "Verify Access";
        private string errorMsg;
        private string totalItems;
        private RootItemCategory rootCategory;
        #endregion Fields

        #region Constructors
        /// <summary>
        /// Private, so every public constructor chains to it and Children is always created and
        /// registered for cross-thread access.
        /// </summary>
        private SharePointBreadcrumbItemViewModel()
        {
            children = new ObservableCollection<SharePointBreadcrumbItemViewModel>();
            BindingOperations.EnableCollectionSynchronization(children, syncRoot);
        }

        public SharePointBreadcrumbItemViewModel(SharePointBreadcrumbControlViewModel breadcrumbViewModel, string displayName, SharePointItemCategory itemCatogory) : this()
        {
            BreadcrumbViewModel = breadcrumbViewModel;
            this.displayName = displayName;
            itemCategory = itemCatogory;
        }

        /// <summary>
        /// A root web becomes Site and any other web becomes Web. ServerRelativeUrl is wrapped in a
        /// completed task to match the Task&lt;string&gt; type that lists supply.
        /// </summary>
        public SharePointBreadcrumbItemViewModel(SharePointBreadcrumbControlViewModel breadcrumbViewModel, SPWebCache web) : this()
        {
            AssociatedWeb = web;
            BreadcrumbViewModel = breadcrumbViewModel;
            uniqueId = web.ID;
            displayName = web.Title;
            itemCategory = web.IsRootWeb ? SharePointItemCategory.Site : SharePointItemCategory.Web;
            siteUrl = web.Url;
            serverRelativeUrl = Task.FromResult(web.ServerRelativeUrl);
            lastItemModifiedDate = web.LastItemModifiedDate;
        }

        /// <summary>
        /// SiteUrl is not set here and stays empty; AssociatedWeb comes from the list's ParentWeb.
        /// </summary>
        public SharePointBreadcrumbItemViewModel(SharePointBreadcrumbControlViewModel breadcrumbViewModel, SPListCache list) : this()
        {
            AssociatedWeb = list.ParentWeb;
            AssociatedList = list;
            BreadcrumbViewModel = breadcrumbViewModel;
            uniqueId = list.ID;
            displayName = list.Title;
            itemCategory = SharePointItemCategory.List;
            serverRelativeUrl = list.ServerRelativeUrl;
            lastItemModifiedDate = list.LastItemModifiedDate;
        }
        /// <summary>
        /// The folder's web and list come from its item's containing list. ServerRelativeUrl is the
        /// list's, not the folder's own. Convert.ToDateTime turns the folder's Modified value into
        /// the date.
        /// </summary>
        public SharePointBreadcrumbItemViewModel(SharePointBreadcrumbControlViewModel breadcrumbViewModel, SPFolderCache folder) : this()
        {
            AssociatedWeb = folder.Item.ContainingList.ParentWeb;
            AssociatedList = folder.Item.ContainingList;
            AssociatedFolder = folder;
            BreadcrumbViewModel = breadcrumbViewModel;
            uniqueId = folder.UniqueId;
            displayName = folder.Name;
            itemCategory = SharePointItemCategory.Folder;
            serverRelativeUrl = AssociatedList.ServerRelativeUrl;
            lastItemModifiedDate = Convert.ToDateTime(folder.Modified);
        }

        /// <summary>
        /// Only AssociatedWeb is filled, so AssociatedList and AssociatedFolder stay null and
        /// UniqueId stays Guid.Empty. The item's UniqueID string goes into ListGuid instead.
        /// </summary>
        public SharePointBreadcrumbItemViewModel(SharePointBreadcrumbControlViewModel breadcrumbViewModel, SharePointListViewItemModel item) : this()
        {
            AssociatedWeb = item.AssociatedWeb;
            BreadcrumbViewModel = breadcrumbViewModel;
            displayName = item.DisplayName;
            internalName = item.InternalName;
            itemCategory = item.ItemCategory;
            listGuid = item.UniqueID;
            siteUrl = item.ContainingWebUrl;
            serverRelativeUrl = item.ServerRelativeUrl;
            imageUrl = item.ImageUrl;
            lastItemModifiedDate = item.LastModifiedOn;
        }

        #endregion Constructors

        #region Properties
        public Guid UniqueId { get { return uniqueId; } set { uniqueId = value; this.OnPropertyChanged("UniqueId"); } }
        public string ListGuid { get { return listGuid; } set { listGuid = value; this.OnPropertyChanged("ListGuid"); } }
        public string DisplayName { get { return displayName; } set { displayName = value; this.OnPropertyChanged("DisplayName"); } }
        public string InternalName { get { return internalName; } set { internalName = value; this.OnPropertyChanged("InternalName"); } }
        /// <summary>
        /// Holds a task rather than a string, so readers must await it or read its result. Web
        /// entries get an already completed task.
        /// </summary>
        public Task<string> ServerRelativeUrl { get { return serverRelativeUrl; } set { serverRelativeUrl = value; this.OnPropertyChanged("ServerRelativeUrl"); } }
        public string TargetUrl { get { return targetUrl; } set { targetUrl = value; this.OnPropertyChanged("TargetUrl"); } }
        public string SourceUrl { get { return sourceUrl; } set { sourceUrl = value; this.OnPropertyChanged("SourceUrl"); } }
        public string SiteUrl { get { return siteUrl; } set { siteUrl = value; this.OnPropertyChanged("SiteUrl"); } }
        public string ImageUrl { get { return imageUrl; } set { imageUrl = value; this.OnPropertyChanged("ImageUrl"); } }
        public DateTime LastItemModifiedDate { get { return lastItemModifiedDate; } set { lastItemModifiedDate = value; this.OnPropertyChanged("LastItemModifiedDate"); } }
        public SharePointItemCategory ItemCategory { get { return itemCategory; } set { itemCategory = value; this.OnPropertyChanged("ItemCategory"); } }
        public ObservableCollection<SharePointBreadcrumbItemViewModel> Children { get { return children; } set { children = value; this.OnPropertyChanged("Children"); } }
        public int SelectedIndex { get { return selectedIndex; } set { selectedIndex = value; this.OnPropertyChanged("SelectedIndex"); } }
        public string UserID { get { return userID; } set { userID = value; this.OnPropertyChanged("UserID"); } }
        public string LoginName { get { return loginName; } set { loginName = value; this.OnPropertyChanged("LoginName"); } }
        public string UserName { get { return userName; } set { userName = value; this.OnPropertyChanged("UserName"); } }
        public string PersonalUrl { get { return personalUrl; } set { personalUrl = value; this.OnPropertyChanged("PersonalUrl"); } }
        public string ValidationMsg { get { return validationMsg; } set { validationMsg = value; this.OnPropertyChanged("ValidationMsg"); } }
        public string ErrorMsg { get { return errorMsg; } set { errorMsg = value; this.OnPropertyChanged("ErrorMsg"); } }
        public string TotalItems { get { return totalItems; } set { totalItems = value; this.OnPropertyChanged("TotalItems"); } }
        public RootItemCategory RootCategory { get { return rootCategory; } set { rootCategory = value; this.OnPropertyChanged("RootCategory"); } }

        /// <summary>
        /// Getter-only, so it is assigned only in the constructors. It is null for entries built
        /// from a display name.
        /// </summary>
        public SPWebCache AssociatedWeb { get; }

        public SPListCache AssociatedList { get; }

        public SPFolderCache AssociatedFolder { get; }

        /// <summary>
        /// Back-reference to the control that created the entry. Every public constructor sets it.
        /// </summary>
        public SharePointBreadcrumbControlViewModel BreadcrumbViewModel { get; }
        #endregion Properties

    }
}
