/*
 * Searches full-text index databases kept under the product's search index folder and fills an
 * observable list of result rows for the UI. The one-argument SearchAsync walks each repository
 * subfolder, the two-argument overload walks each snap subfolder, and the three-argument overload
 * queries that snap's SQLite index and turns each matching row into an item. While doing so it
 * resolves the row's web, list, team and channel through caches held by the instance. Result rows
 * are added from background code under a lock that WPF also uses for the collection. Selecting a
 * row loads its details on a worker thread into the parent page's detail view, and the open
 * command opens files directly or opens their archive container through an archive traversor.
 */
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Archive.Teams;
using Core.FileSystem;
using Core.Properties;
using Core.Search;
using Core.Utilities;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace Manager.ViewModel
{
    /// <summary>
    /// View model behind the search results list; one instance keeps its result rows and its web,
    /// list, team and channel caches across calls until ClearItems runs.
    /// </summary>
    public class SearchListViewModel : ViewModelBase
    {
        #region Variable Declaration
        private static readonly Task yield = Task.Delay(1);

        private string _currentPath = string.Empty;
        private bool _isFocused = false;
        private bool _isArchiveNameColumnVisible = true;
        private bool _isSnapNameColumnVisible = true;
        /// <summary>
        /// Guards _archiveItems: the constructor registers it with WPF collection synchronization
        /// and SearchAsync takes it when adding rows, so binding reads and background adds do not
        /// interleave.
        /// </summary>
        private object _lock = new object();
        private ICommand _itemOpenCommand = null;
        private ObservableCollection<SearchListViewItemModel> _archiveItems;
        private SearchListViewItemModel _selectedItem;
        /// <summary>
        /// The next four lists hold caches found by ElementFolderPath (case-insensitive), so rows
        /// that name the same web, list, team or channel share one cache object across rows and
        /// across snaps.
        /// </summary>
        private List<ArchiveWebCache> _allWebs;
        private List<ArchiveListCache> _allLists;
        private List<ArchiveTeamCache> _allTeams;
        private List<ArchiveChannelCache> _allChannels;
        /// <summary>
        /// Needed by SelectedItem and by detail loading; only the second constructor sets it, so an
        /// instance from the parameterless constructor must not get a non-null selection.
        /// </summary>
        private SearchPageViewModel _parentViewModel;
        #endregion

        #region Constructor

        /// <summary>
        /// Collection synchronization is enabled on the result collection when it is created,
        /// before anything binds to it, so WPF accepts changes raised from worker threads.
        /// </summary>
        public SearchListViewModel()
        {
            this._archiveItems = new ObservableCollection<SearchListViewItemModel>();
            BindingOperations.EnableCollectionSynchronization(this._archiveItems, this._lock);
            this._allWebs = new List<ArchiveWebCache>();
            this._allLists = new List<ArchiveListCache>();
            this._allTeams = new List<ArchiveTeamCache>();
            this._allChannels = new List<ArchiveChannelCache>();
        }

        /// <summary>
        /// Chains to the parameterless constructor so the collections and lock are set up before
        /// the parent is stored.
        /// </summary>
        public SearchListViewModel(SearchPageViewModel searchPageViewModel) : this()
        {
            this._parentViewModel = searchPageViewModel;
        }

        #endregion

        #region Public Properties

        public ObservableCollection<SearchListViewItemModel> ArchiveItems
        {
            get
            {
                return this._archiveItems;
            }
            set
            {
                this._archiveItems = value;
                OnPropertyChanged("ArchiveItems");
            }
        }

        /// <summary>
        /// The field is written before the worker task starts, which lets that task compare against
        /// the latest selection. If A is selected and then B, and A's task finishes last,
        /// _selectedItem is B, so A's details are dropped.
        /// </summary>
        public SearchListViewItemModel SelectedItem
        {
            get
            {
                return this._selectedItem;
            }
            set
            {
                this._selectedItem = value;
                OnPropertyChanged("SelectedItem");

                if (value != null)
                {
                    // Loading details runs on a worker thread so that awaiting list fields does
                    // not block the UI. Each task reads the value passed to this setter, and only
                    // the task of the item still selected sets the current item.
                    Task.Run(async () =>
                    {
                        // The detail item receives the parent's detail view model and the current
                        // search text; it is built off the UI thread and published only at the
                        // end.
                        ArchiveDetailViewItemViewModel currentItem = new ArchiveDetailViewItemViewModel(this._parentViewModel.DetailViewModel, value, this._parentViewModel.SearchText);

                        if (value.ArchiveList != null)
                        {
                            // Rows tied to a list load their properties using that list's field
                            // definitions, and only those rows allow adding to export; other rows
                            // load properties on their own.
                            List<ArchiveFieldCache> fields = await value.ArchiveList?.Fields;
                            await currentItem.LoadItemProperties(fields);

                            currentItem.AddToExportCommandVisible = true;

                            if (this._selectedItem == value) this._parentViewModel.DetailViewModel.CurrentItem = currentItem;
                        }
                        else
                        {
                            currentItem.AddToExportCommandVisible = false;
                            await currentItem.LoadItemPropertiesAsync();
                            if (this._selectedItem == value) this._parentViewModel.DetailViewModel.CurrentItem = currentItem;
                        }
                    });
                }
                else
                {
                    // Clearing the selection empties the detail pane at once, without a worker
                    // task.
                    this._parentViewModel.DetailViewModel.CurrentItem = null;
                }
            }
        }

        public bool ShowArchiveNameColumn
        {
            get
            {
                return this._isArchiveNameColumnVisible;
            }
            set
            {
                this._isArchiveNameColumnVisible = value;
                OnPropertyChanged("ShowArchiveNameColumn");
            }
        }

        public bool ShowSnapNameColumn
        {
            get
            {
                return this._isSnapNameColumnVisible;
            }
            set
            {
                this._isSnapNameColumnVisible = value;
                OnPropertyChanged("ShowSnapNameColumn");
            }
        }

        public string CurrentPath
        {
            get
            {
                return this._currentPath;
            }
            set
            {
                this._currentPath = value;
                OnPropertyChanged("CurrentPath");
            }
        }

        public bool IsFocused
        {
            get
            {
                return this._isFocused;
            }
            set
            {
                this._isFocused = value;
                OnPropertyChanged("IsFocused");
            }
        }

        /// <summary>
        /// Created on first access and reused. A file row opens its file object. Any other row
        /// opens the first non-null container in the order list, web, channel, team, so a row with
        /// both a list and a web opens the list. Exceptions are traced and not rethrown.
        /// </summary>
        public ICommand ItemOpenCommand
        {
            get
            {
                return (this._itemOpenCommand) ?? (this._itemOpenCommand = new RelayCommand(async obj =>
                {
                    try
                    {
                        if (obj is SearchListViewItemModel item)
                        {
                            if (item.ItemType == ArchiveListViewItemType.File)
                            {
                                await item.FileSystemObject?.OpenAsync();
                            }
                            else
                            {
                                // Opening uses archive folder traversal, unlike the regular
                                // traversal SearchAsync uses to read the index folders.
                                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);

                                if (item.ArchiveList != null)
                                {
                                    await traversor.OpenAsync(item.ArchiveList);
                                }
                                else if (item.ArchiveWeb != null)
                                {
                                    await traversor.OpenAsync(item.ArchiveWeb);
                                }
                                else if (item.TeamChannel != null)
                                {
                                    await traversor.OpenAsync(item.TeamChannel);
                                }
                                else if (item.Team != null)
                                {
                                    await traversor.OpenAsync(item.Team);
                                }
                            }
                        }
                        else if (obj is string)
                        {
                            await Task.Delay(1);
                        }
                        else
                        {
                            // Any parameter that is neither a result row nor a string is only
                            // logged.
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchListViewModel", "ItemOpenCommand", "Parameter is not in the expected format");
                        }
                    }
                    catch (Exception ex)
                    {
                        ex.Trace();
                    }
                }));
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Empties the result rows and the web and list caches; the team and channel caches are
        /// left as they are and carry over into the next search.
        /// </summary>
        internal void ClearItems()
        {
            this._archiveItems.Clear();
            this._allLists.Clear();
            this._allWebs.Clear();
        }

        /// <summary>
        /// Treats each immediate subfolder of the search index folder as a repository name. The
        /// callback awaits that repository's search before returning Continue. A missing index
        /// folder yields no rows, and errors are logged with the search text and swallowed.
        /// </summary>
        internal async Task SearchAsync(string searchText)
        {
            try
            {
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                if (traversor.IsDirectory(Product.SearchIndexFolder) == true)
                {
                    await traversor.TraverseAsync(Product.SearchIndexFolder, FileSystemTraversalOption.Folders, async (info, baseFolder, root) =>
                    {
                        await SearchAsync(searchText, info.Name);

                        return FileSystemTraversalCallbackResult.Continue;
                    }, "*.*");
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchListViewModel", "SearchAsync", searchText, ex.Message);
            }
        }

        /// <summary>
        /// Treats each subfolder of the repository's index folder as a snap name. For example,
        /// &lt;index&gt;\RepoA\Snap1 leads to SearchAsync(text, "RepoA", "Snap1").
        /// </summary>
        internal async Task SearchAsync(string searchText, string repoName)
        {
            try
            {
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                string directory = Path.Combine(Product.SearchIndexFolder, repoName);

                if (traversor.IsDirectory(directory) == true)
                {
                    await traversor.TraverseAsync(directory, FileSystemTraversalOption.Folders, async (info, baseFolder, root) =>
                    {
                        await SearchAsync(searchText, repoName, info.Name);

                        return FileSystemTraversalCallbackResult.Continue;
                    }, "*.*");
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchListViewModel", "SearchAsync", searchText, repoName, ex.Message);
            }
        }

        /// <summary>
        /// Queries one snap's index database and appends one row per match. Nothing is added if the
        /// repository does not exist, no snap of that repository has the given name
        /// (case-insensitive), or the index database file is absent.
        /// </summary>
        internal async Task SearchAsync(string searchText, string repoName, string snapName)
        {
            try
            {
                ArchiveRepository repository = new ArchiveRepository(repoName);

                if (repository.Exists() == true)
                {
                    List<ArchiveSnap> snaps = await repository.Snaps;

                    ArchiveSnap snap = snaps.FirstOrDefault(item => item.SnapName.Equals(snapName, StringComparison.InvariantCultureIgnoreCase));

                    if (snap != null)
                    {
                        // For repo "RepoA" and snap "Snap1" this builds
                        // <SearchIndexFolder>\RepoA\Snap1\ followed by the crawler's index
                        // database file name.
                        string dbFile = Path.Combine(Path.Combine(Path.Combine(Product.SearchIndexFolder, repoName), snapName), ArchiveRepositoryCrawler.INDEXDB_FILE_NAME);

                        FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                        if (traversor.IsFile(dbFile))
                        {
                            string connectionString = string.Format("Data Source={0}", dbFile);
                            using (var connection = new System.Data.SQLite.SQLiteConnection(connectionString))
                            {
                                await connection.OpenAsync();
                                // MATCH is SQLite's full-text search operator against the metadata
                                // column. The search text is bound as a parameter, so it is read
                                // as a full-text query expression, not spliced into the SQL.
                                string queryString = "SELECT title, path, webElement, listElement FROM repo WHERE metadata match @searchText";

                                using (var command = new System.Data.SQLite.SQLiteCommand(queryString, connection))
                                {
                                    command.Parameters.AddWithValue("@searchText", searchText);

                                    using (DbDataReader reader = await command.ExecuteReaderAsync())
                                    {
                                        while (await reader.ReadAsync())
                                        {
                                            // Each row carries the item's title and path plus the
                                            // paths of its web and list elements; title is read
                                            // but not used further.
                                            string title = reader.GetString(reader.GetOrdinal("title"));
                                            string elementFolderPath = reader.GetString(reader.GetOrdinal("path"));
                                            string archiveWebPath = reader.GetString(reader.GetOrdinal("webElement"));
                                            string archiveListPath = reader.GetString(reader.GetOrdinal("listElement"));

                                            traversor.CurrentWeb = null;
                                            traversor.ContainingList = null;
                                            traversor.CurrentTeam = null;
                                            traversor.ContainingChannel = null;

                                            ArchiveWebCache web = null;

                                            // A non-blank web path is first tried as a web.
                                            if (string.IsNullOrWhiteSpace(archiveWebPath) == false)
                                            {
                                                web = await GetWebAsync(traversor, archiveWebPath);

                                                if (web != null)
                                                {
                                                    // The traversor carries the current web, list, team
                                                    // and channel as context for the file caches it
                                                    // creates below. The same traversor serves every
                                                    // row, so its context is reset at the start of
                                                    // each row.
                                                    traversor.CurrentWeb = web;
                                                }
                                            }

                                            ArchiveListCache list = null;

                                            // A list is looked up only under a resolved web.
                                            if (web != null && string.IsNullOrWhiteSpace(archiveListPath) == false)
                                            {
                                                list = await GetListAsync(traversor, web, archiveListPath);

                                                if (list != null)
                                                {
                                                    traversor.ContainingList = list;
                                                }
                                            }

                                            ArchiveTeamCache team = null;

                                            // When the web path names no web, the same path is
                                            // tried as a team. For example, a row whose webElement
                                            // resolves no web but is a team folder gets a team
                                            // context and, if listElement is set, a channel.
                                            if (string.IsNullOrWhiteSpace(archiveWebPath) == false && web == null && list == null)
                                            {
                                                team = await GetTeamAsync(traversor, archiveWebPath);

                                                if (team != null)
                                                {
                                                    traversor.CurrentTeam = team;
                                                }
                                            }

                                            ArchiveChannelCache channel = null;

                                            // A channel is looked up only under a resolved team,
                                            // using the list path column.
                                            if (team != null && string.IsNullOrWhiteSpace(archiveListPath) == false)
                                            {
                                                channel = await GetChannelAsync(traversor, team, archiveListPath);

                                                if (channel != null)
                                                {
                                                    traversor.ContainingChannel = channel;
                                                }
                                            }

                                            // The file cache picks up whatever web, list, team or
                                            // channel context was set on the traversor for this
                                            // row.
                                            FileSystemInfoCache info = traversor.CreateFileCache(elementFolderPath);
                                            // A stub is created for every row from the item and
                                            // its parent, but it is only used in the file branch
                                            // below.
                                            FileSystemInfoCache stub = await info.CreateStubFileAsync(info.Parent, true);

                                            lock (this._lock)
                                            {
                                                // The stub stands in for the item only when the path
                                                // is a file inside a resolved web and list; folders
                                                // and team or channel items are shown through the
                                                // plain file cache.
                                                if (traversor.IsFile(elementFolderPath) && web != null && list != null)
                                                {
                                                    this._archiveItems.Add(new SearchListViewItemModel(this, stub, repoName, snap));
                                                }
                                                else
                                                {
                                                    this._archiveItems.Add(new SearchListViewItemModel(this, info, repoName, snap));
                                                }
                                            }

                                            title = null;
                                            elementFolderPath = null;
                                            archiveWebPath = null;
                                            archiveListPath = null;
                                            web = null;
                                            list = null;
                                            info = null;
                                        }
                                    }
                                }

                                // The using block would also close the connection; this closes it
                                // once all rows are read.
                                connection.Close();
                            }
                        }

                        snap = null;
                        traversor = null;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "SearchAsync", ex.Message);
            }
        }

        /// <summary>
        /// Looks up a cached web by folder path, ignoring case, and creates one only on a miss. A
        /// null result is not cached, so a path that yields no web is retried on each row that
        /// names it.
        /// </summary>
        private async Task<ArchiveWebCache> GetWebAsync(FileSystemTraversor traversor, string elementFolderPath)
        {
            ArchiveWebCache webCache = this._allWebs.FirstOrDefault(cache => cache.ElementFolderPath.Equals(elementFolderPath, StringComparison.InvariantCultureIgnoreCase));

            if (webCache == null)
            {
                webCache = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(elementFolderPath));

                if (webCache != null)
                {
                    this._allWebs.Add(webCache);
                }
            }

            return webCache;
        }

        /// <summary>
        /// The lookup compares only the list's folder path, not the web, so a list cached earlier
        /// is returned with the web it was first created under.
        /// </summary>
        private async Task<ArchiveListCache> GetListAsync(FileSystemTraversor traversor, ArchiveWebCache web, string elementFolderPath)
        {
            ArchiveListCache listCache = this._allLists.FirstOrDefault(cache => cache.ElementFolderPath.Equals(elementFolderPath, StringComparison.InvariantCultureIgnoreCase));

            if (listCache == null)
            {
                listCache = await ArchiveListCache.CreateCache(traversor.CreateDirectoryCache(elementFolderPath), web);

                if (listCache != null)
                {
                    this._allLists.Add(listCache);
                }
            }

            return listCache;
        }

        /// <summary>
        /// Same lookup and creation scheme as GetWebAsync, for teams; null results are not cached.
        /// </summary>
        private async Task<ArchiveTeamCache> GetTeamAsync(FileSystemTraversor traversor, string elementFolderPath)
        {
            ArchiveTeamCache teamCache = this._allTeams.FirstOrDefault(cache => cache.ElementFolderPath.Equals(elementFolderPath, StringComparison.InvariantCultureIgnoreCase));

            if (teamCache == null)
            {
                teamCache = await ArchiveTeamCache.CreateCache(traversor.CreateDirectoryCache(elementFolderPath));

                if (teamCache != null)
                {
                    this._allTeams.Add(teamCache);
                }
            }

            return teamCache;
        }

        /// <summary>
        /// Channels are found by folder path alone; the team argument is used only when a new
        /// channel cache is created.
        /// </summary>
        private async Task<ArchiveChannelCache> GetChannelAsync(FileSystemTraversor traversor, ArchiveTeamCache team, string elementFolderPath)
        {
            ArchiveChannelCache channelCache = this._allChannels.FirstOrDefault(cache => cache.ElementFolderPath.Equals(elementFolderPath, StringComparison.InvariantCultureIgnoreCase));

            if (channelCache == null)
            {
                channelCache = await ArchiveChannelCache.CreateCache(traversor.CreateDirectoryCache(elementFolderPath), team);

                if (channelCache != null)
                {
                    this._allChannels.Add(channelCache);
                }
            }

            return channelCache;
        }

        #endregion
    }
}
