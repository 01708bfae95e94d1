/*
 * Builds the restore source and restore target descriptions for the archived item in CurrentItem,
 * which must be set before any of the internal methods run. LoadSourceDetails and
 * LoadTargetDetails each load the archive settings from the Settings folder under the snapshot
 * folder and pick a content source by case-insensitive URL prefix. Both classify the item from its
 * cache entry as a folder named by the web or list GUID, another folder, or a file.
 * GetConfigFolderPath turns the item's proxy file path into an absolute URL under the list. Each
 * method logs exceptions through ErrorLogger and returns a default value instead of throwing.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.IO;
using System.Web;
using Core.Archive.Models;
using Manager.View;
using Core.Restore.Models;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Manager.ViewModel
{
    public class ArchiveDetailViewModel : Core.ViewModel.ViewModelBase
    {
        ArchiveDetailViewItemViewModel _currentItem = null;
        /// <summary>
        /// Creates the history, properties and permissions child view models; the other two
        /// constructors chain here so those are always present.
        /// </summary>
        public ArchiveDetailViewModel()
        {
            _historyViewModel = new ArchiveHistoryViewModel();
            _propertiesViewModel = new ArchivePropertiesViewModel();
            _permissionsViewModel = new ArchivePermissionsViewModel();
        }
        /// <summary>
        /// Only one of the explorer or search view models is stored; the other stays null.
        /// </summary>
        public ArchiveDetailViewModel(ArchiveExplorerPageViewModel explorerViewModel): this()
        {
            _explorerViewModel = explorerViewModel;
        }

        public ArchiveDetailViewModel(SearchPageViewModel searchViewModel) : this()
        {
            _searchViewModel = searchViewModel;
        }

        public ArchiveDetailViewItemViewModel CurrentItem
        {
            get { return _currentItem; }
            set
            {
                _currentItem = value;
                OnPropertyChanged("CurrentItem");
            }
        }

        /// <summary>
        /// Runs on a thread-pool task. Any exception is logged and the task yields
        /// default(RestoreSource). This includes the case where GetTypeAndUrl returned null and
        /// reading its Url throws.
        /// </summary>
        internal Task<RestoreSource> LoadSourceDetails()
        {
            return Task.Run(async() =>
            {
                try
                {
                    //Get the RestoreSource mapping for the source web from the archive source settings
                    ArchiveSource source = null;

                    var settingsPath = string.Empty;

                    // The settings folder comes from the explorer page's snapshot folder when the
                    // item was opened there, otherwise from the search result's snapshot folder.
                    if (CurrentItem.ContainerViewModel.ExplorerViewModel != null)
                        settingsPath = Path.Combine(CurrentItem.ContainerViewModel.ExplorerViewModel.SnapFolderPath, "Settings");
                    else
                        settingsPath = Path.Combine(CurrentItem.SearchListViewItemModel.SnapFolderPath, "Settings");

                    var setSource = await ArchiveSettings.LoadProjectAsync(settingsPath);
                    // The first content source whose WebUrl is a case-insensitive prefix of the
                    // archived web URL wins; source stays null if none matches, leaving SiteID
                    // null.
                    source = setSource.ContentSources.Where(m =>
                                CurrentItem.ArchiveWeb.Url.StartsWith(
                                             m.WebUrl,
                                             StringComparison.InvariantCultureIgnoreCase
                                             )).FirstOrDefault();

                    var webUrl = CurrentItem?.ArchiveWeb?.Url;
                    // For an item inside a list, the list's server-relative URL is resolved
                    // against its parent web URL and URL-decoded. The initializer's Url is
                    // replaced further down by GetTypeAndUrl's result.
                    if (CurrentItem.ArchiveList != null)
                    {
                        var serverRelativeUrl = await CurrentItem.ArchiveList.ServerRelativeUrl;
                        webUrl = HttpUtility.UrlDecode(new Uri(new Uri(CurrentItem.ArchiveList.ParentWeb.Url), serverRelativeUrl).AbsoluteUri);
                    }

                    // The snapshot name is tried as a date first; if it does not parse, the stored
                    // SnapTime is used.
                    var str_DateTime = CurrentItem?.SnapName;
                    DateTime dtTime = DateTime.MinValue;
                    if (!DateTime.TryParse(str_DateTime, out dtTime))
                        dtTime = (DateTime)CurrentItem?.SnapTime;

                    // Missing list or web details default to Guid.Empty, empty strings or the
                    // current time. RelativePath strips the snapshot folder prefix by length, so
                    // the cached full name must start with SnapFolderPath.
                    var restoreSource = new RestoreSource
                    {
                        WebID = CurrentItem?.ArchiveWeb?.ID ?? Guid.Empty,
                        ListID = CurrentItem?.ArchiveList?.ID ?? Guid.Empty,
                        SiteID = source?.SiteId,
                        Url = webUrl,
                        ItemName = CurrentItem?.Name,
                        AbsolutePath = CurrentItem.ItemCache.FullName,
                        RelativePath = CurrentItem.ItemCache.FullName.Substring(CurrentItem.SnapFolderPath.Length),
                        Title = CurrentItem.ArchiveList?.Title ?? string.Empty,
                        Description = CurrentItem.ArchiveList?.Description ?? string.Empty,
                        LastModifiedOn = CurrentItem.ArchiveList?.LastItemModifiedDate ?? DateTime.Now,
                        ListConfigFolderPath = CurrentItem.ArchiveList?.ElementFolderPath ?? string.Empty,
                        WebConfigFolderPath = CurrentItem.ArchiveWeb?.ElementFolderPath ?? string.Empty,
                        RepoName = CurrentItem.RepoName,
                        SnapTime = dtTime,
                    };

                    // Url and Type come from the same classification GetTypeAndUrl uses, so a list
                    // source points at the list itself rather than its web.
                    var targetdetails = await GetTypeAndUrl();
                    restoreSource.Url = targetdetails.Url;
                    restoreSource.Type = targetdetails.Type;

                    return restoreSource;
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveDetailViewModel", "LoadSourceDetails", ex.Message);
                }

                return default(RestoreSource);
            });
        }

        /// <summary>
        /// The target is the place the item is restored into, which is one level above the item for
        /// folders and items.
        /// </summary>
        internal async Task<RestoreTarget> LoadTargetDetails()
        {
            try
            {
                var target = new RestoreTarget
                {
                    ID = CurrentItem.ArchiveWeb.ID.ToString(),
                    ParentWebUrl = CurrentItem.ArchiveWeb?.Url ?? string.Empty,
                    Title = CurrentItem.ArchiveWeb?.Title ?? string.Empty,
                    Description = string.Empty
                };

                // A directory named by the archived web's GUID is the web, one named by the list's
                // GUID is the list, and any other directory is a folder. A GUID-named directory
                // matching neither leaves Url and Type unset.
                if (CurrentItem.ItemCache.IsDirectory)
                {
                    if(Guid.TryParse(CurrentItem.ItemCache.Name, out Guid folderID))
                    {
                        if (folderID.Equals(CurrentItem.ArchiveWeb?.ID))
                        {
                            target.Url = CurrentItem.ArchiveWeb?.Url ?? string.Empty;
                            target.Type = RestoreTargetType.Web;
                        }
                        else if (folderID.Equals(CurrentItem.ArchiveList?.ID))
                        {
                            // A list is restored into its parent web, so the target URL is the web
                            // URL, not the list URL.
                            var webUri = new Uri(CurrentItem.ArchiveList.ParentWeb.Url);
                            target.Url = CurrentItem.ArchiveList.ParentWeb.Url;
                            target.Type = RestoreTargetType.List;
                        }
                    }
                    else
                    {
                        // Folders and items are targeted by the owning list's ID.
                        target.ID = CurrentItem.ArchiveList.ID.ToString();
                        target.Url = await GetConfigFolderPath(".folder.metadata");
                        // Cutting at the last slash gives the parent container, e.g. a folder URL
                        // ending /Docs/A/B becomes one ending /Docs/A.
                        target.Url = target.Url.Substring(0, target.Url.LastIndexOf("/"));
                        target.Type = RestoreTargetType.Folder;
                    }
                    
                }
                else if (CurrentItem.ItemCache.IsDirectory == false)
                {
                    target.ID = CurrentItem.ArchiveList.ID.ToString();
                    target.Url = await GetConfigFolderPath(".metadata");
                    target.Url = target.Url.Substring(0, target.Url.LastIndexOf("/"));
                    target.Type = RestoreTargetType.Item;
                }

                //Get the RestoreSource mapping for the source web from the archive source settings
                var source = default(ArchiveSource);
                var srcPath = string.Empty;

                if (CurrentItem.ContainerViewModel.ExplorerViewModel != null)
                    srcPath = Path.Combine(CurrentItem.ContainerViewModel.ExplorerViewModel.SnapFolderPath, "Settings");
                else if (CurrentItem.SearchListViewItemModel != null)
                    srcPath = Path.Combine(CurrentItem.SearchListViewItemModel.SnapFolderPath, "Settings");

                var setSource = await ArchiveSettings.LoadProjectAsync(srcPath);

                source = setSource.ContentSources.Where(a => target.Url.StartsWith(a.Url, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                // Falls back to a source configured below the target, when the target URL is a
                // prefix of a source URL.
                if (source == null)
                    source = setSource.ContentSources.Where(a => a.Url.StartsWith(target.Url, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();

                // Only the profile name and authentication mode are copied; with no matching
                // source, Profile is left unset.
                if (source != null)
                    target.Profile = new Core.Archive.Models.Profile
                    {
                        Name = source.Profile.Name,
                        AuthenticationMode = source.Profile.AuthenticationMode
                    };

                return target;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveDetailView", "LoadTargetDetails", ex.Message);
            }

            return default(RestoreTarget);
        }

        /// <summary>
        /// Classifies the item as web, list, folder, library file or list item, and derives its
        /// absolute URL from the archive layout. Returns null after logging on failure.
        /// </summary>
        internal async Task<SourceTypeAndUrl> GetTypeAndUrl()
        {
            // The result is built here and returned only if every lookup succeeds; on an exception
            // the caller receives null.
            SourceTypeAndUrl tempModel = new SourceTypeAndUrl();

            try
            {
                if (CurrentItem.ItemCache.IsDirectory)
                {
                    var folderGuid = Guid.Empty;

                    // The directory name is parsed as a GUID to tell web and list folders apart
                    // from ordinary folders.
                    if (Guid.TryParse(CurrentItem.ItemCache.Name, out folderGuid))
                    {
                        if (folderGuid.Equals(CurrentItem.ArchiveWeb?.ID)) // folder web
                        {
                            tempModel.Url = CurrentItem.ArchiveWeb?.Url ?? string.Empty;
                            tempModel.Type = RestoreSourceType.Web;
                        }
                        else if (folderGuid.Equals(CurrentItem.ArchiveList?.ID)) // folder list
                        {
                            var webUri = new Uri(CurrentItem.ArchiveList.ParentWeb.Url);
                            // A list URL is the scheme and authority of the parent web followed by
                            // the list's server-relative URL.
                            tempModel.Url = webUri.GetLeftPart(UriPartial.Authority) + await CurrentItem.ArchiveList.ServerRelativeUrl;
                            tempModel.Type = RestoreSourceType.List;
                        }
                    }
                    else
                    {
                        // Ordinary folders are described by a .folder.metadata proxy file, whose
                        // suffix GetConfigFolderPath strips.
                        tempModel.Url = await GetConfigFolderPath(".folder.metadata");
                        tempModel.Type = RestoreSourceType.Folder;
                    }
                }
                else
                {
                    tempModel.Url = await GetConfigFolderPath(".metadata");
                    // Files are told apart from list items only by the archive entity type. A
                    // missing entity counts as a list item.
                    tempModel.Type = CurrentItem.ItemCache.ArchiveEntity?.EntityType == Core.FileSystem.ArchiveEntityType.File ? RestoreSourceType.File : RestoreSourceType.ListItem;
                }

                return tempModel;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveDetailViewModel", "GetTypeAndUrl", ex.Message);
            }

            return default(SourceTypeAndUrl);
        }

        ArchiveExplorerPageViewModel _explorerViewModel = null;
        public ArchiveExplorerPageViewModel ExplorerViewModel
        {
            get { return _explorerViewModel; }
        }

        SearchPageViewModel _searchViewModel = null;
        public SearchPageViewModel SearchViewModel
        {
            get { return _searchViewModel; }
        }

        ArchiveHistoryViewModel _historyViewModel = null;
        public ArchiveHistoryViewModel HistoryViewModel
        {
            get { return _historyViewModel; }
        }

        ArchivePropertiesViewModel _propertiesViewModel = null;
        public ArchivePropertiesViewModel PropertiesViewModel
        {
            get { return _propertiesViewModel; }
        }

        ArchivePermissionsViewModel _permissionsViewModel = null;
        public ArchivePermissionsViewModel PermissionViewModel
        {
            get { return _permissionsViewModel; }
        }

        /// <summary>
        /// Takes the part of the proxy file path after the list GUID and turns backslashes into
        /// slashes. It drops the proxy suffix and prefixes the web authority and list
        /// server-relative URL. For example, a proxy path ending {listId}\A\b.txt.metadata under a
        /// list at /sites/x/Docs becomes the authority plus /sites/x/Docs/A/b.txt.
        /// </summary>
        private async Task<string> GetConfigFolderPath(string proxyExtension = ".metadata")
        {
            try
            {
                var listGuid = CurrentItem.ArchiveList.ID;

                var path = CurrentItem.ItemCache?.AssociatedProxyFile.FullName;
                // Everything up to and including the first occurrence of the list GUID is dropped,
                // keeping the item's path inside the list.
                var Item_Path = path.Substring(path.IndexOf(listGuid.ToString())).Replace(listGuid.ToString(), "");

                Item_Path =  Item_Path.Replace("\\", "/");
                if (Item_Path.EndsWith(proxyExtension, StringComparison.InvariantCultureIgnoreCase))
                {
                    // The suffix is cut at its first occurrence within the relative path.
                    var dotIndex = Item_Path.IndexOf(proxyExtension); //only for the file should remove the end part
                    Item_Path = Item_Path.Substring(0, dotIndex);
                }

                var webUri = new Uri(CurrentItem.ArchiveList.ParentWeb.Url);
                return  webUri.GetLeftPart(UriPartial.Authority) + await CurrentItem.ArchiveList.ServerRelativeUrl + Item_Path;
            }
            catch (Exception ex)
            {
                // Logs the web URL, list URL and proxy path, each with a placeholder where
                // unavailable, then returns an empty string.
                var logger = ErrorLogger.GetInstance();
                var url = CurrentItem?.ArchiveList?.ParentWeb?.Url ?? "Unable to get web URL";
                var listUrlTask = CurrentItem?.ArchiveList?.ServerRelativeUrl;
                // The list URL is itself a task, so it is awaited only when the list exists.
                var listUrl = listUrlTask != null ? await listUrlTask : null;

                logger.WriteError(Guid.Empty, "ArchiveDetailView", "GetItemUrl",
                    url,
                    listUrl ?? "Unable to get list URL",
                    CurrentItem?.ItemCache?.AssociatedProxyFile?.FullName ?? "Unable to get item full name",
                    ex.Message);
            }

            return string.Empty;
        }

        private bool IsMatch(ArchiveSource m)
        {
            return CurrentItem.ArchiveWeb.Url.StartsWith(m.WebUrl, StringComparison.InvariantCultureIgnoreCase);
        }
    }

    /// <summary>
    /// Carries the URL and source type computed by GetTypeAndUrl back to LoadSourceDetails.
    /// </summary>
    internal class SourceTypeAndUrl
    {
        public string Url { get; set; }

        public RestoreSourceType Type { get; set; }
    }
}
