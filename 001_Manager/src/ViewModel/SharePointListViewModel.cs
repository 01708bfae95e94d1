/*
 * Backs a WPF list that shows site collections, Teams teams and channels, a web's lists and
 * sub-webs, a list's folders, or OneDrive users, all in one observable collection. Site
 * collections, teams and channels are filled directly by their own load methods. Web, list, folder
 * and OneDrive requests go through a dataflow pipeline instead: each LoadAsync overload stamps a
 * request with a new page number and posts it, and an action block runs one request at a time. A
 * request whose number is no longer the latest is dropped, so only the last navigation repaints
 * the list. The pipeline loaders add items under a lock that is also registered with WPF binding,
 * and a page id issued by the count view model ties background count events to the page that
 * started them.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Core.Archive.Models;
using Core.Extensions;
using Core.ViewModel;
using Microsoft.SharePoint.Client;
using Microsoft.Online.SharePoint.TenantAdministration;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Teams;

namespace Manager.ViewModel
{
  public class SharePointListViewModel : ViewModelBase
  {
    #region Private Fields

    private readonly SharePointExplorerPageViewModel explorerViewModel;
    /// <summary>
    /// Guards listItems. The constructor registers it with BindingOperations, so WPF reads the
    /// collection under this same lock while loader threads add items under it.
    /// </summary>
    private readonly object syncLock = new object();
    /// <summary>
    /// Unbounded queue of pending load requests. Posting completes as soon as the buffer accepts
    /// the request, so LoadAsync callers return before the load itself runs.
    /// </summary>
    private readonly BufferBlock<LoadInfo> items;
    /// <summary>
    /// Consumes queued requests and awaits the task each handler returns, so a load must finish
    /// before the next request starts.
    /// </summary>
    private readonly ActionBlock<LoadInfo> target;
    /// <summary>
    /// Runs the background web counts for sub-webs and issues the page id that their completion
    /// events carry.
    /// </summary>
    private readonly EnumeratorCountViewModel countViewModel;
    /// <summary>
    /// Item for the web whose contents are shown. Its stats are refreshed from webInformation when
    /// count events for the current page arrive.
    /// </summary>
    private SharePointListViewItemModel rootWebItem;
    /// <summary>
    /// Running totals for the shown web. The loaders add its direct lists, their items and its
    /// sub-webs, and OnWebCountCompletedEvent adds totals from finished background counts.
    /// </summary>
    private SPWebInformation webInformation;
    private SharePointListViewItemModel selectedItem;
    private SharePointBreadcrumbControlViewModel breadcrumbViewModel;
    /// <summary>
    /// Read by HandleItemOpenCommand: while false, opening a list or folder item does nothing.
    /// </summary>
    internal bool canOpenLists = false;
    private ObservableCollection<SharePointListViewItemModel> listItems;
    private RelayCommand itemOpenCommand;
    /// <summary>
    /// Number of the latest load request. It is incremented atomically for each request and read
    /// with Interlocked.Read, so loaders can tell whether a newer request has been made since
    /// theirs.
    /// </summary>
    internal long pageCounter;
    private Visibility archiveMenuButtonVisibility = Visibility.Collapsed;
    private ArchiveJobType archiveJobType = ArchiveJobType.None;
    /// <summary>
    /// Id of the page now shown. BeginPage replaces it at the start of each pipeline load, so count
    /// events from an earlier page fail the match in OnWebCountCompletedEvent.
    /// </summary>
    private Guid pageId = Guid.NewGuid();

    #endregion

    #region Class - LoadInfo

    /// <summary>
    /// Immutable description of one load request: what to open, whether to push a breadcrumb entry,
    /// and the page number it was issued under.
    /// </summary>
    internal class LoadInfo
    {
      private readonly SPWebCache web;
      private readonly SPListCache list;
      private readonly SPFolderCache folder;
      private readonly bool addBreadcrumbItem;
      private readonly long pageIndex;
      private readonly SharePointItemCategory itemCategory;

      /// <summary>
      /// Only web is set, so list and folder stay null. Category Site routes the request to
      /// LoadWebAndListsAsync unless OneDrive mode is on.
      /// </summary>
      internal LoadInfo(SPWebCache web, bool flag, long pageIndex)
      {
        this.web = web;
        this.addBreadcrumbItem = flag;
        this.pageIndex = pageIndex;
        this.itemCategory = SharePointItemCategory.Site;
      }

      /// <summary>
      /// Takes the web from the list's parent, so a list request still carries its web. Category
      /// List routes it to LoadFoldersAsync.
      /// </summary>
      internal LoadInfo(SPListCache list, bool flag, long pageIndex)
      {
        this.web = list.ParentWeb;
        this.list = list;
        this.addBreadcrumbItem = flag;
        this.pageIndex = pageIndex;
        this.itemCategory = SharePointItemCategory.List;
      }

      /// <summary>
      /// Derives the list and web from the folder's containing list, so a folder request has all
      /// three set.
      /// </summary>
      internal LoadInfo(SPFolderCache folder, bool flag, long pageIndex)
      {
        this.web = folder.Item.ContainingList.ParentWeb;
        this.list = folder.Item.ContainingList;
        this.folder = folder;
        this.addBreadcrumbItem = flag;
        this.pageIndex = pageIndex;
        this.itemCategory = SharePointItemCategory.Folder;
      }

      internal SPWebCache Web
      { get { return this.web; } }

      internal SPListCache List
      { get { return this.list; } }

      internal SPFolderCache Folder
      { get { return this.folder; } }

      internal bool AddBreadcrumbItem
      { get { return this.addBreadcrumbItem; } }

      internal long PageIndex
      { get { return this.pageIndex; } }

      internal SharePointItemCategory ItemCategory
      { get { return this.itemCategory; } }
    }

    #endregion

    #region ctor

    public SharePointListViewModel(SharePointExplorerPageViewModel explorerViewModel)
    {
      this.explorerViewModel = explorerViewModel;
      this.breadcrumbViewModel = explorerViewModel.BreadcrumbViewModel;
      // Every completed web count reaches OnWebCountCompletedEvent through this subscription, and
      // that handler filters by page id.
      this.countViewModel = new EnumeratorCountViewModel();
      this.countViewModel.AllWebCountCompletedEvent += OnWebCountCompletedEvent;

      listItems = new ObservableCollection<SharePointListViewItemModel>();
      // Lets WPF bindings enumerate the collection while background tasks add to it, provided both
      // sides take syncLock.
      BindingOperations.EnableCollectionSynchronization(listItems, syncLock);

      #region Init dataflow pipeline

      items = new BufferBlock<LoadInfo>();

      // MaxDegreeOfParallelism 1 keeps two loads from clearing and filling Items at once.
      // BoundedCapacity 1 keeps waiting requests in the buffer rather than in this block.
      target = new ActionBlock<LoadInfo>(
                                         async info =>
                                         {
                                           // The explorer's job type is checked first: in OneDrive
                                           // mode every request, whatever its category, becomes a
                                           // OneDrive user load. Otherwise Site and Web load a
                                           // web's lists and sub-webs, and any other category
                                           // (List, Folder) loads folders.
                                           if (explorerViewModel.ArchiveJobType == ArchiveJobType.OneDrive)
                                           {
                                             await LoadOneDriveUsersAsync(info);
                                             return;
                                           }

                                           if (info.ItemCategory == SharePointItemCategory.Site ||
                                               info.ItemCategory == SharePointItemCategory.Web)
                                           {
                                             await LoadWebAndListsAsync(info);
                                           }
                                           else
                                           {
                                             await LoadFoldersAsync(info);
                                           }
                                         },
                                         new ExecutionDataflowBlockOptions
                                         {
                                           BoundedCapacity = 1,

                                           MaxDegreeOfParallelism = 1
                                         });

      // Completion of the buffer flows on to the action block, so completing items also completes
      // target once the pending requests are done.
      items.LinkTo(
                   target,
                   new DataflowLinkOptions
                   {
                     PropagateCompletion = true
                   });
      #endregion
    }

    #endregion

    #region Load - SiteCollection

    /// <summary>
    /// Replaces the list with one item per given site collection, copying URL, title and
    /// description; an empty input leaves the view empty. Items are added directly rather than
    /// through the pipeline, so pageCounter does not change.
    /// </summary>
    internal async Task LoadSiteCollectionAsync(List<SiteCollectionInfo> siteCollections)
    {
      try
      {
        ClearItems();

        foreach (var siteCollection in siteCollections)
        {
          var item
            = new SharePointListViewItemModel(this, SharePointItemCategory.SiteCollections);

          item.SiteCollectionUrl = siteCollection.Url;
          item.DisplayName = siteCollection.Title;
          item.Description = siteCollection.Description;

          Items.Add(item);
        }
      }
      catch (Exception exception)
      {
        // Errors are logged and swallowed, so a failure part way through leaves the items added
        // before it.
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointListViewModel",
                                    "LoadSiteCollectionAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Site collection scopes

    /// <summary>
    /// Builds a single scope from the scheme and host of the URL. GetLeftPart(UriPartial.Authority)
    /// keeps the scheme, host and any port and drops the path and query, and then the fixed suffix
    /// is appended. A relative or malformed URL makes the Uri constructor throw.
    /// </summary>
    internal string[] GetSiteCollectionScopes(string siteCollectionUrl)
    {
      var uri = new Uri(siteCollectionUrl);
      var scope = uri.GetLeftPart(UriPartial.Authority) + "//allsites.fullcontrol";

      return new string[]
             {
               scope
             };
    }
    #endregion

    #region Load - Teams

    /// <summary>
    /// Shows the teams of the current Teams context, one item per team. Each item gets its own name
    /// fields and a Team record holding the team's id, name and description.
    /// </summary>
    internal async Task LoadTeamsAsync()
    {
      try
      {
        this.ClearItems();

        var teams = await this.explorerViewModel.ContextContainer.CurrentTeamsContext.Teams;

        foreach (var team in teams)
        {
          var item
            = new SharePointListViewItemModel(this, SharePointItemCategory.Team);

          item.Description = team.Description;
          item.Name = team.DisplayName;

          item.Team.ID = team.ID.ToString();
          item.Team.Description = team.Description;
          item.Team.Name = team.DisplayName;

          Items.Add(item);
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointListViewModel",
                                    "LoadTeamsAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Load - SiteCollection properties

    /// <summary>
    /// Pages through the tenant's site properties, excluding personal sites, and returns them as
    /// SiteCollectionInfo. Each round trip sets StartIndex to the token returned by the previous
    /// page, starting from null. The loop stops when the server returns a null or empty token.
    /// </summary>
    internal async Task<List<SiteCollectionInfo>> LoadSiteCollectionPropertiesAsync(SPClaimsContext spContext)
    {
      var siteCollections = new List<SiteCollectionInfo>();

      try
      {
        // The client context is built from the claims context's base address and access token, and
        // it is disposed when paging ends or fails.
        using (var clientContext = spContext.CreateClientContext(spContext.BaseAddress.AbsoluteUri, spContext.AccessToken))
        {
          var tenant = new Tenant(clientContext);

          var filter = new SPOSitePropertiesEnumerableFilter
          {
            IncludePersonalSite = PersonalSiteFilter.Exclude
          };

          string startIndex = null;

          do
          {
            filter.StartIndex = startIndex;

            var siteProperties = tenant.GetSitePropertiesFromSharePointByFilters(filter);

            // Load must be registered before ExecuteQueryAsync, so the round trip fetches the page
            // together with its next-page token.
            clientContext.Load(siteProperties);
            await clientContext.ExecuteQueryAsync();

            foreach (var site in siteProperties)
            {
              siteCollections.Add(new SiteCollectionInfo
              {
                Title = site.Title,
                Url = site.Url,
                Description = site.Description
              });
            }

            startIndex = siteProperties.NextStartIndexFromSharePoint;
          }
          while (!string.IsNullOrEmpty(startIndex));
        }
      }
      catch (Exception exception)
      {
        // A failure on any page is logged, and the method returns the sites gathered from earlier
        // pages instead of throwing.
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointListViewModel",
                                    "LoadSiteCollectionPropertiesAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }

      return siteCollections;
    }
    #endregion

    #region Load - Channels

    /// <summary>
    /// Replaces the list with the team's channels. Each item records both the channel and its
    /// parent team, so opening it later has both ids.
    /// </summary>
    internal async Task LoadChannelsAsync(TeamCache team)
    {
      try
      {
        this.ClearItems();

        var channels = await team.Channels;

        foreach (var channel in channels)
        {
          var item
            = new SharePointListViewItemModel(this, SharePointItemCategory.Channel);

          item.Description = channel.Description;
          item.Name = channel.Name;

          item.Team.ID = channel.ParentTeam.ID.ToString();
          item.Team.Description = channel.ParentTeam.Description;
          item.Team.Name = channel.ParentTeam.DisplayName;

          item.Channel.ID = channel.Id;
          item.Channel.Name = channel.Name;
          item.Channel.Description = channel.Description;

          this.Items.Add(item);
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadChannelsAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Web count completed

    /// <summary>
    /// Adds a finished background count to the shown web's totals and refreshes the root item;
    /// events with a different page id are ignored. For example, totals of 2 webs, 3 lists and 35
    /// items plus an event of 4 webs, 6 lists and 120 items give 6 webs, 9 lists and 155 items.
    /// </summary>
    private void OnWebCountCompletedEvent(object sender, WebCountCompletedEventArgs e)
    {
      if (rootWebItem != null && pageId.Equals(e.PageId))
      {
        webInformation._webCount += e.Stats._webCount;
        webInformation._listCount += e.Stats._listCount;
        webInformation._listItemCount += e.Stats._listItemCount;

        UpdateStats(rootWebItem, webInformation);
      }
    }
    #endregion

    #region Send OneDriveUsers

    /// <summary>
    /// Posts a request built by the caller. It is processed only if its PageIndex equals
    /// pageCounter when the handler runs, so the caller must issue it with the current counter
    /// value. In OneDrive mode it reaches LoadOneDriveUsersAsync.
    /// </summary>
    internal async Task SendOneDriveUsers(LoadInfo loadInfo)
    {
      try
      {
        await items.SendAsync(loadInfo);
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "SendOneDriveUsers",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }

    #endregion

    #region Properties - ExplorerViewModel

    public SharePointExplorerPageViewModel ExplorerViewModel
    { get { return explorerViewModel; } }
    #endregion

    #region Properties - SelectedItem

    public SharePointListViewItemModel SelectedItem
    {
      get => selectedItem;
      // Raises the change notification first, then starts the update of the restore target's URL
      // text.
      set
      {
        selectedItem = value;
        OnPropertyChanged("SelectedItem");
        SetRestoreTargetUrlText(value);
      }
    }

    /// <summary>
    /// Runs on the thread pool and is not awaited, so the setter returns before the item's Url
    /// resolves. The text is written only if a restore target page exists when the task runs.
    /// </summary>
    private void SetRestoreTargetUrlText(SharePointListViewItemModel value)
    {
      _ = Task.Run(async () =>
      {
        if (explorerViewModel.RestoreTargetPageViewModel != null)
        {
          var restoreTargetPageViewModel = explorerViewModel.RestoreTargetPageViewModel;
          var newTargetUrlText = await value.Url;
          restoreTargetPageViewModel.NewTargetUrlText = newTargetUrlText;
        }
        });
    }

    #endregion

    #region Clear items

    /// <summary>
    /// Empties the collection under syncLock, so a bound read never sees it half changed.
    /// </summary>
    private void ClearItems()
    {
      try
      {
        lock (syncLock)
        {
          listItems.Clear();
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "ClearItems",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Visibility - ArchiveMenuButtonVisibility

    public Visibility ArchiveMenuButtonVisibility
    {
      get => archiveMenuButtonVisibility;
      set
      {
        archiveMenuButtonVisibility = value;
        OnPropertyChanged("ArchiveMenuButtonVisibility");
      }
    }
    #endregion

    #region IsSPListViewBusy

    private bool isSPListViewBusy;

    /// <summary>
    /// Set by the restore target page while it loads the list for the chosen target site.
    /// </summary>
    public bool IsSPListViewBusy
    {
      get => isSPListViewBusy;
      set
      {
        isSPListViewBusy = value;
        OnPropertyChanged("IsSPListViewBusy");
      }
    }
    #endregion

    #region IsArchiveJobType - Backup

    /// <summary>
    /// Wraps the archiveJobType field, which HandleItemOpenCommand sets when a site collection is
    /// opened. Pipeline routing reads the explorer view model's job type, not this property.
    /// </summary>
    public ArchiveJobType IsArchiveJobType
    {
      get => archiveJobType;
      set
      {
        archiveJobType = value;
        OnPropertyChanged("IsArchiveJobType");
      }
    }
    #endregion

    #region Properties - BreadcrumbViewModel

    public SharePointBreadcrumbControlViewModel BreadcrumbViewModel
    { get { return breadcrumbViewModel; } }

    #endregion

    #region Properties - Items

    /// <summary>
    /// Setting a new collection raises the change so bindings move to it. ClearItems and the
    /// loaders then work on the new collection.
    /// </summary>
    public ObservableCollection<SharePointListViewItemModel> Items
    {
      get => listItems;
      set
      {
        listItems = value;
        OnPropertyChanged("Items");
      }
    }

    #endregion

    #region Load - Web

    /// <summary>
    /// Queues a web load stamped with the next page number. The atomic increment makes every
    /// earlier request stale at once, while a null web is ignored and leaves the counter as it was.
    /// </summary>
    internal async Task LoadAsync(SPWebCache web, bool addBreadcrumbItem = false)
    {
      try
      {
        if (web != null)
        {
          await items.SendAsync(
                                new LoadInfo(web, addBreadcrumbItem, Interlocked.Increment(ref pageCounter)));
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadAsync",
                                    new string[]
                                    {
                                      "Web",
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Load - List

    /// <summary>
    /// Works as the web overload does, but for a list, which LoadFoldersAsync shows as the folders
    /// at the list's root.
    /// </summary>
    internal async Task LoadAsync(SPListCache list, bool addBreadcrumbItem = false)
    {
      try
      {
        if (list != null)
        {
          await items.SendAsync(
                                new LoadInfo(list, addBreadcrumbItem, Interlocked.Increment(ref pageCounter)));
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadAsync",
                                    new string[]
                                    {
                                      "List",
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region Load - Folder

    /// <summary>
    /// Works as the web overload does, but for a folder; the request also carries the folder's list
    /// and web.
    /// </summary>
    internal async Task LoadAsync(SPFolderCache folder, bool addBreadcrumbItem = false)
    {
      try
      {
        if (folder != null)
        {
          await items.SendAsync(
                                new LoadInfo(folder, addBreadcrumbItem, Interlocked.Increment(ref pageCounter)));
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadAsync",
                                    new string[]
                                    {
                                      "Folder",
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region LoadFoldersAsync

    /// <summary>
    /// Shows the sub-folders of a list root or of a folder. Staleness is checked before clearing
    /// and again before the breadcrumb, but not per item, so an enumeration that has started runs
    /// to its end even if a newer request arrives.
    /// </summary>
    private async Task LoadFoldersAsync(LoadInfo info)
    {
      try
      {
        var web = info.Web;
        var list = info.List;

        var folder = info.Folder;
        var serverRelativeFolderUrl = string.Empty;

        // A list request enumerates from the list's own server-relative URL and a folder request
        // from the folder's. Any other category keeps the empty string.
        if (info.ItemCategory == SharePointItemCategory.List)
        {
          serverRelativeFolderUrl = await list.ServerRelativeUrl;
        }
        else if (info.ItemCategory == SharePointItemCategory.Folder)
        {
          serverRelativeFolderUrl = folder.ServerRelativeUrl;
        }

        explorerViewModel.StatusMessage = "Loading " + list?.Title + "...";

        try
        {
          // Stale requests return here before touching Items. For example, requests 7 and 8 queued
          // back to back leave pageCounter at 8, so request 7 returns and only request 8 repaints.
          if (Interlocked.Read(ref pageCounter) != info.PageIndex)
          {
            return;
          }

          this.ClearItems();
          // A new page id makes count events from the previous page fail their match.
          this.pageId = this.countViewModel.BeginPage();

          this.webInformation = new SPWebInformation();

          // Each entry is mounted before its type is checked. Only folders become items, files are
          // skipped, and the callback returns true for both.
          await list.GetFilesAndFoldersAsync(
            serverRelativeFolderUrl,
            async sourceItem =>
            {
              await sourceItem.MountAsync();
              
              if (sourceItem.IsFolder)
              {
                var folderCache
                  = await sourceItem.GetFolderCacheAsync();

                var item = new SharePointListViewItemModel(this, folderCache);

                lock (syncLock)
                {
                  Items.Add(item);
                }
              }

              return true;
            });

          // The breadcrumb is pushed only when it was requested and no newer request was made
          // during the enumeration, so the trail gets no entry for a page that was replaced.
          if (!info.AddBreadcrumbItem || Interlocked.Read(ref pageCounter) != info.PageIndex)
          {
            return;
          }

          if (info.ItemCategory == SharePointItemCategory.List)
          {
            await explorerViewModel.BreadcrumbViewModel.AddToCollection(list);
          }
          else if (info.ItemCategory == SharePointItemCategory.Folder)
          {
            await explorerViewModel.BreadcrumbViewModel.AddToCollection(folder);
          }
        }
        catch (Exception exception)
        {
          ErrorLogger.GetLogger().WriteError(
                                      Guid.Empty,
                                      "SharePointExplorerListViewModel",
                                      "LoadFoldersAsync",
                                      new string[]
                                      {
                                        "Enumerator",
                                        exception.Message
                                      });
        }
        finally
        {
          // Runs on every exit from the inner try and clears the status message set above.
          countViewModel.EndPage();
          explorerViewModel.StatusMessage = string.Empty;
        }
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadFoldersAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }
    }
    #endregion

    #region  LoadWebAndListsAsync

    /// <summary>
    /// Loads a web's page on the thread pool: the root web item, then its visible lists, then its
    /// sub-webs, and finally the breadcrumb entry. The returned task completes only when all of
    /// this is done, so the action block still waits before taking the next request.
    /// </summary>
    private Task LoadWebAndListsAsync(LoadInfo info)
    {
      return Task.Run(async () =>
      {
        var web = info.Web;
        explorerViewModel.StatusMessage = "Loading " + web?.Title + "...";
        try
        {
          if (Interlocked.Read(ref pageCounter) != info.PageIndex)
          {
            return;
          }

          ClearItems();
          this.pageId = this.countViewModel.BeginPage();

          // The root web item is added first, so it heads the list. It is also kept so that count
          // events can update its totals.
          rootWebItem = await CreateWebItem(web);
          webInformation = new SPWebInformation();

          // Each stage returns false when it sees a newer request, which stops the later stages
          // and skips the breadcrumb.
          if (await LoadListsAsync(web, info.PageIndex))
          {
            if (await LoadSubWebsAsync(web, info.PageIndex))
            {
              if (info.AddBreadcrumbItem && Interlocked.Read(ref pageCounter) == info.PageIndex)
              {
                await explorerViewModel.BreadcrumbViewModel.AddToCollection(web);
              }
            }
          }
        }
        catch (Exception exception)
        {
          ErrorLogger.GetLogger().WriteError(
                                      Guid.Empty,
                                      "SharePointExplorerListViewModel",
                                      "LoadWebAndListsAsync",
                                      new string[]
                                      {
                                        exception.Message
                                      });
        }
        finally
        {
          countViewModel.EndPage();
          explorerViewModel.StatusMessage = string.Empty;
        }
      });
    }

    #endregion

    #region  LoadOneDriveUsersAsync

    /// <summary>
    /// Lists OneDrive users for the web's context. A user with a user name, account name and
    /// profile id gets an item, but the item is added only when the personal site lookup reports
    /// state "2". A failure for one user is logged and the enumeration goes on.
    /// </summary>
    internal Task LoadOneDriveUsersAsync(LoadInfo info)
    {
      return Task.Run(async () =>
      {
        var web = info.Web;
        explorerViewModel.StatusMessage = "Loading " + web?.Title + "...";
        try
        {
          if (Interlocked.Read(ref pageCounter) != info.PageIndex)
          {
            return;
          }

          this.ClearItems();
          this.pageId = this.countViewModel.BeginPage();

          rootWebItem = await CreateWebItem(web);
          webInformation = new SPWebInformation();

          // There is no staleness check inside the enumeration, so once it starts it keeps adding
          // users until the enumeration ends.
          await web.Context.EnumerateOneDriveUsers(
            async user =>
            {
              if (user != null &&

                  !string.IsNullOrEmpty(user.UserName) &&

                  !string.IsNullOrEmpty(user.AccountName) &&

                  !string.IsNullOrEmpty(user.UserProfileId))
              {
                try
                {
                  var item = new SharePointListViewItemModel(this, web);

                  item.UserID = user.UserProfileId;
                  item.UserName = user.UserName;
                  item.LoginName = user.AccountName;
                  item.ItemCategory = SharePointItemCategory.User;
                  // The email is taken from the user's SIP address field.
                  item.Email = user.SipAddress;

                  // Each qualifying user costs one awaited lookup inside its callback.
                  var personalSiteInformation = await web.Context.GetPersonalSiteInformation(item.LoginName);
                  if (personalSiteInformation.State == "2")
                  {
                    item.IsOneDriveAvailable = true;
                    item.PersonalUrl = personalSiteInformation.Url;
                    // Records the local time of loading, not a time reported by the service.
                    item.LastModifiedOn = DateTime.Now;
                    lock (syncLock)
                    {
                      Items.Add(item);
                    }
                  }
                }
                catch (Exception exception)
                {
                  ErrorLogger.GetLogger().WriteError(
                                              Guid.Empty,
                                              "SharePointListViewModel",
                                              "LoadOneDriveUsersAsync",
                                              new string[]
                                              {
                                                exception.Message
                                              });
                }
              }
            });
        }
        catch (Exception exception)
        {
          ErrorLogger.GetLogger().WriteError(
                                      Guid.Empty,
                                      "SharePointListViewModel",
                                      "LoadOneDriveUsersAsync",
                                      new string[]
                                      {
                                        exception.Message
                                      });
        }
        finally
        {
          countViewModel.EndPage();
          explorerViewModel.StatusMessage = string.Empty;
        }
      });
    }

    #endregion  //LoadOneDriveUsersAsync

    #region Create Web Item

    /// <summary>
    /// Creates the Site item for a web and adds it to Items under the lock. On failure it logs and
    /// returns null.
    /// </summary>
    private async Task<SharePointListViewItemModel> CreateWebItem(SPWebCache web)
    {
      try
      {
        var webItem
          = new SharePointListViewItemModel(this, web);

        webItem.ItemCategory = SharePointItemCategory.Site;

        lock (syncLock)
        {
          Items.Add(webItem);
        }

        return webItem;
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteLine(
                                   Guid.NewGuid(),
                                   "SharePointListViewModel",
                                   "CreateWebItem",
                                   new string[]
                                   {
                                     exception.Message
                                   });
      }

      return null;
    }
    #endregion

    #region Load - Sub-Websites

    /// <summary>
    /// Adds one item per sub-web and starts a background count for each, then returns true. It
    /// returns false only when it sees a newer request. A failure for one sub-web is logged and the
    /// loop moves on.
    /// </summary>
    private async Task<bool> LoadSubWebsAsync(SPWebCache web, long pageIndex)
    {
      try
      {
        if (Interlocked.Read(ref pageCounter) != pageIndex)
        {
          return false;
        }

        var webs = await web.Webs;

        foreach (var subWeb in webs)
        {
          try
          {
            if (Interlocked.Read(ref pageCounter) != pageIndex)
            {
              return false;
            }

            await subWeb.MountIfRequiredAsync();

            var item = new SharePointListViewItemModel(this, subWeb);

            lock (syncLock)
            {
              Items.Add(item);
            }

            // Counts the direct sub-web now. Any further totals reach webInformation only through
            // count completion events.
            webInformation._webCount++;

            // The callback updates this sub-web's own item. The page id travels with the job so
            // that its completion events can be matched to this page.
            await this.countViewModel.ExecuteAsync(new ExecutionInfo
            {
              Web = subWeb,
              OnWebCountCompleted = stats => UpdateStats(item, stats),
              PageId = this.pageId
            });
          }
          catch (Exception exception)
          {
            ErrorLogger.GetLogger().WriteError(
                                        Guid.Empty,
                                        "SharePointExplorerListViewModel",
                                        "LoadSubWebsAsync",
                                        new string[]
                                        {
                                          subWeb?.Title ?? "No title", subWeb?.Url ?? "No Url",
                                          exception.Message
                                        });
          }
        }

        return true;
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadSubWebsAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }

      return true;
    }
    #endregion

    #region Update Stats

    /// <summary>
    /// Stores the stats on the item and builds its summary text: for example, 2 webs, 3 lists and
    /// 35 items give "2 Webs, 3 Lists, 35 Items".
    /// </summary>
    private void UpdateStats(SharePointListViewItemModel item, SPWebInformation stats)
    {
      item.Stats = stats;
      item.StatsMessage = $"{stats.WebCount} Webs, {stats.ListCount} Lists, {stats.ListItemCount} Items";
    }
    #endregion

    #region Load - Lists

    /// <summary>
    /// Adds one item per visible list of the web, and adds each list and its item count to
    /// webInformation. It returns false for a null web or a newer request. Hidden lists are skipped
    /// and not counted, so visible lists of 10, 20 and 5 items plus one hidden list add 3 to the
    /// list count and 35 to the item count.
    /// </summary>
    private async Task<bool> LoadListsAsync(SPWebCache web, long pageIndex)
    {
      try
      {
        if (web == null)
        {
          return false;
        }

        // Read up front so that per-list error entries can name the web.
        var webUrl = web.Url;

        if (Interlocked.Read(ref pageCounter) != pageIndex)
        {
          return false;
        }

        var lists = await web.Lists;

        foreach (var list in lists)
        {
          try
          {
            if (Interlocked.Read(ref pageCounter) != pageIndex)
            {
              return false;
            }

            if (list.Hidden == true)
            {
              continue;
            }

            var item
              = new SharePointListViewItemModel(this, list);

            lock (syncLock)
            {
              Items.Add(item);
            }

            webInformation._listCount++;
            webInformation._listItemCount += list.ItemCount;
          }
          catch (Exception exception)
          {
            ErrorLogger.GetLogger().WriteError(
                                        Guid.Empty,
                                        "SharePointExplorerListViewModel",
                                        "LoadListsAsync",
                                        new string[]
                                        {
                                          list?.Title ?? "No title", webUrl, exception.Message
                                        });
          }
        }

        return true;
      }
      catch (Exception exception)
      {
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointExplorerListViewModel",
                                    "LoadListsAsync",
                                    new string[]
                                    {
                                      exception.Message
                                    });
      }

      return true;
    }

    #endregion

    #region ItemOpenCommand
    /// <summary>
    /// Created on first use and reused afterwards.
    /// </summary>
    public ICommand ItemOpenCommand
    { get { return itemOpenCommand ?? (itemOpenCommand = new RelayCommand(HandleItemOpenCommand)); } }
    #endregion
    #region HandleItemOpenCommand

    /// <summary>
    /// Opens the given item by category. Sites and webs load their lists and sub-webs, site
    /// collections first get their own SharePoint context, and teams show their channels. Lists and
    /// folders open only when canOpenLists is set, and other categories, such as channels and
    /// users, do nothing. Being async void, it gives callers no way to await the load.
    /// </summary>
    private async void HandleItemOpenCommand(object obj)
    {
      if (obj is SharePointListViewItemModel)
      {
        var model
          = (obj as SharePointListViewItemModel);

        // The selection is set first, so the restore target URL update starts even for categories
        // that open nothing.
        SelectedItem = model;

        if (model.ItemCategory == SharePointItemCategory.Site ||
            model.ItemCategory == SharePointItemCategory.Web)
        {
          await LoadAsync(model.AssociatedWeb, true);
        }
        else if (model.ItemCategory == SharePointItemCategory.SiteCollections)
        {
          // The certificate file is read from the Settings folder of the current repository.
          var certificatePath = Path.Combine(
                                             Core.Product.CommonArchiveRepositoryFolderPath,
                                             explorerViewModel.RepoName,
                                             "Settings",
                                             "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3");

          var commonApplicationContext
            = ClientApplicationContext.Create(
                                              "00000000-0000-0000-0000-000000000000",
                                              certificatePath);

          // The scopes are derived from the item's URL by GetSiteCollectionScopes.
          var appScopes
            = this.GetSiteCollectionScopes(model.SiteCollectionUrl);

          var spContext = await commonApplicationContext.CreateSharePointContextAsync(
                                                                                      model.SiteCollectionUrl,
                                                                                      appScopes);
          // Opening a site collection switches the job type to site collections before its root web is
          // loaded.
          this.IsArchiveJobType = ArchiveJobType.SiteCollections;

          // The root web of the new context goes through the normal pipeline with a breadcrumb
          // entry.
          await LoadAsync(spContext.Web, true);
        }
        else if (model.ItemCategory == SharePointItemCategory.Team)
        {
          // The stored ID string is parsed back into a Guid, and a string that is not a valid Guid
          // makes the constructor throw.
          var team
            = await this.ExplorerViewModel.ContextContainer.CurrentTeamsContext.GetTeamByIdAsync(new Guid(model.Team.ID));

          await this.LoadChannelsAsync(team);

          // The breadcrumb entry is added by display name, with category Channel.
          await this.explorerViewModel.BreadcrumbViewModel.AddToCollection(team.DisplayName, SharePointItemCategory.Channel);
        }
        else if (canOpenLists)
        {
          if (model.ItemCategory == SharePointItemCategory.List)
          {
            await LoadAsync(model.AssociatedList, true);
          }
          else if (model.ItemCategory == SharePointItemCategory.Folder)
          {
            await LoadAsync(model.AssociatedFolder, true);
          }
        }
      }
      else
      {
        // Any parameter that is not a list item model is only logged.
        ErrorLogger.GetLogger().WriteError(
                                    Guid.Empty,
                                    "SharePointListViewModel",
                                    "ItemOpenCommand",
                                    new string[]
                                    {
                                      "Parameter is not in the expected format"
                                    });
      }
    }
    #endregion
  }
}
