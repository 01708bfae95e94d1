/*
 * Bindable row for a SharePoint browsing list, built from a cached web, list or folder, or from a
 * category alone. Each constructor copies display fields from its source and sets ItemCategory.
 * ServerRelativeUrl and Url are AsyncLazy values created with
 * LazyThreadSafetyMode.PublicationOnly. Their factories read the cached objects only on first
 * access, not during construction. Url falls back to SiteCollectionUrl when no lazy value was
 * built. The user, OneDrive, team and channel members are bindable slots that none of these
 * constructors fill, and they keep their initial values until set from outside.
 */
namespace Manager.ViewModel
{
    using Core.Archive.Models;
    using Core.Utilities;
    using Core.ViewModel;
    using System;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Media.Imaging;
    using Pelvera.SharePoint.Core;

    public class SharePointListViewItemModel : ViewModelBase
    {
        #region [Variables]

        /// <summary>
        /// These are set only in constructors: the web form sets the web, the list form sets web
        /// and list, and the folder form sets all three; unset ones stay null.
        /// </summary>
        private readonly SPWebCache associatedWeb;
        private readonly SPListCache associatedList;
        private readonly SPFolderCache associatedFolder;
        private readonly SharePointListViewModel masterListViewModel;
        private readonly AsyncLazy<string> serverRelativeUrl;
        private readonly AsyncLazy<string> url;

        private string userID = string.Empty;
        private string userName = string.Empty;
        private string loginName = string.Empty;
        private string email = string.Empty;
        private BitmapSource icon;
        private bool isOneDriveAvailable;
        private string personalUrl;
        private string uniqueID = string.Empty;
        /// <summary>
        /// Team and Channel start as new empty objects rather than null, so bindings can read their
        /// members before any real value is assigned.
        /// </summary>
        private Team team = new Team();
        private Channel channel = new Channel();
        private string displayName = string.Empty;
        private string siteCollectionUrl = string.Empty;
        private string internalName = string.Empty;
        private string description = string.Empty;
        private string name = string.Empty;
        private string containingWebUrl = string.Empty;
        private string imageUrl;
        private DateTime lastModifiedOn;
        private string statsMessage = string.Empty;
        private SPWebInformation stats;
        private bool showAnchors;
        /// <summary>
        /// Site is the default, kept only if a constructor does not overwrite it.
        /// </summary>
        private SharePointItemCategory itemCategory = SharePointItemCategory.Site;
        #endregion

        /// <summary>
        /// Leaves the associated web, list and folder and both lazy URLs null, so reading
        /// ServerRelativeUrl on such an item throws a NullReferenceException; its Url is its SiteCollectionUrl.
        /// </summary>
        public SharePointListViewItemModel(SharePointListViewModel masterListViewModel, SharePointItemCategory itemCatogory)
        {
            this.masterListViewModel = masterListViewModel;
            itemCategory = itemCatogory;
        }

        public SharePointListViewItemModel(SharePointListViewModel masterListViewModel, SPWebCache web)
        {
            this.masterListViewModel = masterListViewModel;
            this.associatedWeb = web;

            this.displayName = web.Title;
            this.uniqueID = web.ID.ToString();
            // For a web, both URLs are the web's own Url, which for a subweb is not the site
            // collection root.
            this.siteCollectionUrl = this.containingWebUrl = web.Url;
            this.description = web.Description;
            // The root web of a site collection is marked Site; every other web is Web.
            this.itemCategory = web.IsRootWeb ? SharePointItemCategory.Site : SharePointItemCategory.Web;
            this.lastModifiedOn = web.LastItemModifiedDate;
            // The factories read associatedWeb when first awaited, so later changes to the cached
            // web's URLs before that point are picked up.
            this.serverRelativeUrl = new AsyncLazy<string>(() => this.associatedWeb.ServerRelativeUrl, LazyThreadSafetyMode.PublicationOnly);
            this.url = new AsyncLazy<string>(() => this.associatedWeb.Url, LazyThreadSafetyMode.PublicationOnly);
        }

        public SharePointListViewItemModel(SharePointListViewModel masterListViewModel, SPListCache list)
        {
            this.masterListViewModel = masterListViewModel;
            this.associatedList = list;
            this.associatedWeb = list.ParentWeb;

            this.displayName = list.Title;
            this.description = list.Description;
            this.internalName = list.EntityTypeName;
            this.uniqueID = list.ID.ToString();
            // For a list, both URLs hold the parent web's Url.
            this.siteCollectionUrl = this.containingWebUrl = list.ParentWeb.Url;
            this.itemCategory = SharePointItemCategory.List;
            this.lastModifiedOn = list.LastItemModifiedDate;
            this.imageUrl = new Uri(new Uri(this.associatedWeb.Url.TrimEnd('/')), list.ImageUrl).OriginalString;
            // Stats and StatsMessage go through their property setters, so bound views see the
            // item count; for example 42 items give "42 Items".
            this.Stats = new SPWebInformation()
            {
                ListItemCount = list.ItemCount
            };

            this.StatsMessage = list.ItemCount.ToString() + " Items";
            this.serverRelativeUrl = new AsyncLazy<string>(() => this.associatedList.ServerRelativeUrl, LazyThreadSafetyMode.PublicationOnly);
            this.url = new AsyncLazy<string>(() => this.associatedList.AbsoluteUrl, LazyThreadSafetyMode.PublicationOnly);
        }

        public SharePointListViewItemModel(SharePointListViewModel masterListViewModel, SPFolderCache folder)
        {
            this.masterListViewModel = masterListViewModel;
            // The web and list are reached through folder.Item.ContainingList, so these lines
            // require Item and ContainingList to be non-null.
            this.associatedWeb = folder.Item.ContainingList.ParentWeb;
            this.associatedList = folder.Item.ContainingList;

            this.associatedFolder = folder;
            // Folders use a fixed pack URI pointing to an image in the application's own resources
            // instead of a SharePoint image.
            this.imageUrl = "pack://application:,,,/Images/folder.gif";
            this.displayName = folder.Name;
            this.uniqueID = folder.UniqueId.ToString();
            // ContainingWebUrl holds the folder's server-relative URL here, while
            // SiteCollectionUrl stays empty, so the Url fallback is never used for folders.
            this.containingWebUrl = folder.ServerRelativeUrl;
            this.description = string.Empty;
            this.itemCategory = SharePointItemCategory.Folder;
            // Convert.ToDateTime parses Modified; a null value gives DateTime.MinValue and an
            // unparseable string throws FormatException.
            this.lastModifiedOn = Convert.ToDateTime(folder.Modified);

            // These lambdas capture the folder parameter directly rather than the associatedFolder
            // field.
            this.serverRelativeUrl = new AsyncLazy<string>(() => folder.ServerRelativeUrl, LazyThreadSafetyMode.PublicationOnly);
            this.url = new AsyncLazy<string>(() => folder.AbsoluteUrl, LazyThreadSafetyMode.PublicationOnly);
        }

        public string UserID
        {
            get { return this.userID; }
            set { this.Set(nameof(this.UserID), ref this.userID, value); }
        }

        public string UserName
        {
            get { return this.userName; }
            set { this.Set(nameof(this.UserName), ref this.userName, value); }
        }

        public string LoginName
        {
            get { return this.loginName; }
            set { this.Set(nameof(this.LoginName), ref this.loginName, value); }
        }

        public string Email
        {
            get { return this.email; }
            set { this.Set(nameof(this.Email), ref this.email, value); }
        }

        public BitmapSource Icon
        {
            get { return this.icon; }
            set { this.Set(nameof(this.Icon), ref this.icon, value); }
        }

        public bool IsOneDriveAvailable
        {
            get { return this.isOneDriveAvailable; }
            set { this.Set(nameof(this.IsOneDriveAvailable), ref this.isOneDriveAvailable, value); }
        }

        public string PersonalUrl
        {
            get { return this.personalUrl; }
            set { this.Set(nameof(this.PersonalUrl), ref this.personalUrl, value); }
        }

        public string UniqueID
        {
            get { return this.uniqueID; }
            set { this.Set(nameof(this.UniqueID), ref this.uniqueID, value); }
        }

        public Team Team
        {
            get { return this.team; }
            set { this.Set(nameof(this.Team), ref this.team, value); }
        }

        public Channel Channel
        {
            get { return this.channel; }
            set { this.Set(nameof(this.Channel), ref this.channel, value); }
        }

        public string DisplayName
        {
            get { return this.displayName; }
            set { this.Set(nameof(this.DisplayName), ref this.displayName, value); }
        }

        public string SiteCollectionUrl
        {
            get { return this.siteCollectionUrl; }
            set { this.Set(nameof(this.SiteCollectionUrl), ref this.siteCollectionUrl, value); }
        }

        public string InternalName
        {
            get { return this.internalName; }
            set { this.Set(nameof(this.InternalName), ref this.internalName, value); }
        }

        public string Description
        {
            get { return this.description; }
            set { this.Set(nameof(this.Description), ref this.description, value); }
        }

        public string Name
        {
            get { return this.name; }
            set { this.Set(nameof(this.Name), ref this.name, value); }
        }

        public string ContainingWebUrl
        {
            get { return this.containingWebUrl; }
            set { this.Set(nameof(this.ContainingWebUrl), ref this.containingWebUrl, value); }
        }

        public string ImageUrl
        {
            get { return this.imageUrl; }
            set { this.Set(nameof(this.ImageUrl), ref this.imageUrl, value); }
        }

        public DateTime LastModifiedOn
        {
            get { return this.lastModifiedOn; }
            set { this.Set(nameof(this.LastModifiedOn), ref this.lastModifiedOn, value); }
        }

        public string StatsMessage
        {
            get { return this.statsMessage; }
            set { this.Set(nameof(this.StatsMessage), ref this.statsMessage, value); }
        }

        public SPWebInformation Stats
        {
            get { return this.stats; }
            set { this.Set(nameof(this.Stats), ref this.stats, value); }
        }

        public SharePointItemCategory ItemCategory
        {
            get { return this.itemCategory; }
            set { this.Set(nameof(this.ItemCategory), ref this.itemCategory, value); }
        }

        public bool ShowAnchors
        {
            get { return this.showAnchors; }
            set { this.Set(nameof(this.ShowAnchors), ref this.showAnchors, value); }
        }

        /// <summary>
        /// These read-only accessors return null for the kinds of item that the constructor did not
        /// supply with that object.
        /// </summary>
        public SPWebCache AssociatedWeb
        {
            get { return this.associatedWeb; }
        }

        public SPListCache AssociatedList
        {
            get { return this.associatedList; }
        }

        public SPFolderCache AssociatedFolder
        {
            get { return this.associatedFolder; }
        }

        public SharePointListViewModel MasterListViewModel
        {
            get { return this.masterListViewModel; }
        }

        /// <summary>
        /// The first read starts the factory; later reads return the same task, so awaiting it
        /// again does not query the cached object again.
        /// </summary>
        public Task<string> ServerRelativeUrl => this.serverRelativeUrl.Value;

        /// <summary>
        /// The category-only constructor leaves url null, so Url then returns an already completed
        /// task holding SiteCollectionUrl, which is empty unless set.
        /// </summary>
        public Task<string> Url => this.url?.Value ?? Task.FromResult(this.siteCollectionUrl);
    }
}
