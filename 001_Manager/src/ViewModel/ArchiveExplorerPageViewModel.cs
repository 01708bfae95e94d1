/*
 * Drives the Archive Explorer page. It holds the open archive repository and snapshot, plus a
 * cache of the archive web, list and fields being viewed, and owns the list, breadcrumb and detail
 * view models, each built with this page model. Initialize stores the repository and snapshot and
 * derives the title, snapshot name and time. OnFlyoutCollapsed then fills the breadcrumb and list
 * for the open level: all repositories, one repository's snapshots, or a snapshot's folder. The
 * Update methods and MoveArchiveContentToLocalFolder keep the cache consistent; the view-facing
 * properties raise PropertyChanged, while Repo, Snap and the cache accessors do not.
 */
using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using Core.ViewModel;
using Manager.Pages;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace Manager.ViewModel
{
    //
    // Summary:
    //      Page viewmodel for Archive Explorer page
    //
    public sealed class ArchiveExplorerPageViewModel : ViewModelBase
    {
        #region Private members
        #region ContentEntryTimer

        private static readonly Task Delay = Task.Delay(1);

        #endregion

        private string _statusMessage = string.Empty;
        private string _placeHolderSearchText = "Search";
        private bool _showSnapSearchColumn = true;

        private string _snapName;
        private DateTime _snapTime;
        private string _title;
        private string _subTitle;

        /// <summary>
        /// These three defaults match what the IsItInsideFlyout setter produces for true: sub-view
        /// hidden with an "Auto" share.
        /// </summary>
        private bool _isItInsideFlyout = true;
        private string _subViewScreenShare = "Auto";
        private bool _showSubView = false;

        private ArchiveRepository _repo = null;
        private ArchiveSnap _snap = null;

        private string _snapFolderPath = string.Empty;

        // ** cache for selected archive web and list
        private ArchiveWebCache _archiveWeb = null;
        private ArchiveListCache _archiveList = null;

        /// <summary>
        /// Fields of _archiveList. It becomes a new empty list whenever the web or list is cleared
        /// or replaced, and is filled from the awaited Fields of a newly set list.
        /// </summary>
        private List<ArchiveFieldCache> _selectedFieldCache = null;

        // viewmodel

        private readonly ArchiveListViewModel _masterListViewModel;
        private readonly ArchiveBreadcrumbViewModel _breadcrumbViewModel;
        private readonly ArchiveDetailViewModel _detailViewModel;
        #endregion

        //
        // Summary:
        //      Constructor
        //
        public ArchiveExplorerPageViewModel(IArchiveExplorerPageViewService service) : base()
        {
            // Assigned only here; PageViewService is get-only.
            PageViewService = service;
            _snapFolderPath = string.Empty;

            // set up master view model
            _masterListViewModel = new ArchiveListViewModel(this);

            _breadcrumbViewModel = new ArchiveBreadcrumbViewModel(this);
            _detailViewModel = new ArchiveDetailViewModel(this);

            // Heading for the top level, where no repository is open; Initialize overwrites it.
            _title = "All Archives";
            _subTitle = "Use this page to navigate archive snapshot content. Expand this page to view metadata and version history of an archived item as in SharePoint. Restore archived content to SharePoint if required.";
        }

        //
        // Summary:
        //      Constructor with a specific archive repository
        //
        public ArchiveExplorerPageViewModel(
            ArchiveRepository repo,
            IArchiveExplorerPageViewService service) 
            :   this(service)
        {
            // A null snapshot opens the page at the repository level.
            Initialize(repo, null);
        }

        //
        // Summary:
        //      Constructor with a specific archive repository and snapshop.
        //
        public ArchiveExplorerPageViewModel(
            ArchiveRepository repo,
            SnapViewModel snap,
            IArchiveExplorerPageViewService service) 
            :   this(service)
        {
            // Unwraps the ArchiveSnap from the SnapViewModel, so snap must not be null here.
            Initialize(repo, snap.Snap);
        }

        //
        // Summary:
        //      Initialize page view from archive repository
        //
        // Parameters:
        //      repository
        //          Repository to use to populate page view
        //
        //      snap
        //          Archive snap to use to populate page view
        internal void Initialize(ArchiveRepository repository, ArchiveSnap snap)
        {
            // Writes the fields behind Title, SnapName and SnapTime directly, so this method
            // raises no PropertyChanged.
            Repo = repository;
            Snap = snap;

            if (repository == null)
            {
                _title = string.Empty;
            }
            else
            {
                // A repository whose settings have no name gives an empty title rather than null.
                _title = repository.ArchiveSettings.Name ?? "";
            }

            if (Snap == null)
            {
                _snapFolderPath = string.Empty;
                _snapName = string.Empty;
                _snapTime = DateTime.MinValue;
            }
            else
            {
                _snapFolderPath = snap.SnapFolderPath;

                // The display name uses local time, formatted as short date plus short time in the
                // current culture, while _snapTime keeps the unconverted value.
                var localSnapTime = snap.SnapTime.ToLocalTime();
                _snapName = localSnapTime.ToShortDateString() + " " + localSnapTime.ToShortTimeString();
                _snapTime = snap.SnapTime;
            }
        }

        //
        // Summary:
        //      Unload view model
        //
        internal void Uninitialize()
        {
            // Leaves Snap, the title and the web/list cache unchanged.
            Repo = null;
            _snapFolderPath = string.Empty;
            _snapName = string.Empty;
            _snapTime = DateTime.MinValue;
        }

        //
        // Event: OnFlyoutCollapsed
        //
        internal async Task OnFlyoutCollapsed()
        {
            // Picks the level from what Initialize stored. With neither repository nor snapshot it
            // lists all repositories; with a repository but no snapshot it lists that repository's
            // snapshots. Any snapshot opens its folder path, with the snapshot name in the
            // breadcrumb.
            if (Repo == null && Snap == null)
            {
                // The title is reset without PropertyChanged.
                _title = "All Archives";
                await _breadcrumbViewModel.AddCommonArchiveRepositoryItem();
                await _masterListViewModel.LoadRepositoriesAsync();
            }
            else if (Snap == null)
            {
                await this._breadcrumbViewModel.AddArchiveRepository(Repo);
                await this._masterListViewModel.LoadRepositorySnapshotsAsync(Repo.Name);
            }
            else
            {
                await this._breadcrumbViewModel.AddItem(_snapFolderPath, _snapName);
                // Selects the snapshot's root folder; the remaining arguments are null.
                await this._masterListViewModel.ExecuteItemSelectChange(_snapFolderPath, null, null, null, null);
            }

            // Runs after whichever load finished, so focus goes to the freshly filled list.
            _masterListViewModel.IsFocused = true;
        }

        //
        // Summary:
        //      Update view model with archive web cache.
        //
        // Parameters:
        //      archiveWebCache
        //          Archive web cache
        //
        internal void UpdateViewTitleWithArchiveWeb(ArchiveWebCache archiveWebCache)
        {
            // A null web also clears the list and fields, since they belong to the web.
            if (archiveWebCache == null)
            {
                _archiveWeb = null;
                _archiveList = null;
                _selectedFieldCache = new List<ArchiveFieldCache>();
            }
            else
            {
                Guid newId = archiveWebCache.ID;
                // For the first web, currentId is null, and Guid.Equals against a null Guid? is
                // false, so the new web is taken.
                Guid? currentId = _archiveWeb?.ID;

                // The same web ID keeps the current list and fields; only a different web resets
                // them.
                if (!newId.Equals(currentId))
                {
                    _archiveWeb = archiveWebCache;
                    _archiveList = null;
                    _selectedFieldCache = new List<ArchiveFieldCache>();
                }
            }
        }

        //
        // Summary:
        //      Update view model with archive list cache.
        //
        // Parameters:
        //      archiveList
        //          Archive list cache
        //
        internal async Task UpdateViewTitleWithArchiveList(ArchiveListCache archiveList)
        {
            // Clearing the list keeps the current web.
            if (archiveList == null)
            {
                _archiveList = null;
                _selectedFieldCache = new List<ArchiveFieldCache>();
            }
            else
            {
                Guid newId = archiveList.ID;
                Guid? currentId = _archiveList?.ID;
                // The same list ID skips reloading the fields.
                if (!newId.Equals(currentId))
                {
                    _archiveList = archiveList;
                    // _archiveList already points to the new list while Fields is awaited, so
                    // until the next line SelectedFields still returns the previous list's fields.
                    var fields = await _archiveList.Fields;
                    _selectedFieldCache = fields.ToList();
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread and finds the content directory for an archive path. For a
        /// directory it walks recursively and returns the content directory of the last web or list
        /// element reported. It records that web and list in the cache without the resets the
        /// Update methods perform. For a non-directory, or if nothing is reported, the path comes
        /// back unchanged.
        /// </summary>
        internal Task<string> MoveArchiveContentToLocalFolder(string path)
        {
            return Task.Run(async () =>
            {
                var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
                var contentDirectory = path;

                if (fileSystemTraversor.IsDirectory(path))
                {
                    // The fields of the last list found are loaded after the traversal has
                    // finished, so _selectedFieldCache matches _archiveList.
                    var itemFound = false;
                    // A local function, so it can write this call's contentDirectory and
                    // itemFound; it is attached to this traversor only.
                    void ArchiveFileFoundHandler(object sender, ArchiveFileFoundEventArgs e)
                    {
                        // The element is the parent of what was found: a web for its lists, a
                        // list for its items.
                        if (e.ElementType == ArchiveElementType.Web)
                        {
                            contentDirectory = e.ContentDirectory.FullName;
                            _archiveWeb = e.Element as ArchiveWebCache;
                        }
                        else if (e.ElementType == ArchiveElementType.List)
                        {
                            contentDirectory = e.ContentDirectory.FullName;
                            _archiveList = e.Element as ArchiveListCache;
                            itemFound = true;
                        }
                    }

                    // A bare drive such as "D:" gets a trailing backslash, so it names the drive
                    // root rather than the current directory on that drive.
                    string cleanupRootDirectory = (path.EndsWith(":")) ? path + "\\" : path;
                    // One completed task with the default result is created once and returned for
                    // every visited entry. The callback does no work; results arrive through
                    // ArchiveFileFound.
                    var callBackResultTask = Task.FromResult(default(FileSystemTraversalCallbackResult));

                    fileSystemTraversor.ArchiveFileFound += ArchiveFileFoundHandler;

                    // Walks every file under the root, recursively.
                    await fileSystemTraversor.TraverseAsync(cleanupRootDirectory, FileSystemTraversalOption.Recursive, (fileSystemInfoCache, key, nameLiteral) =>
                    {
                        return callBackResultTask;
                    }, "*.*");

                    // Only a list found by this walk triggers a field load; a walk that found only
                    // a web leaves _selectedFieldCache as it was.
                    if (itemFound && _archiveList != null)
                    {
                        var fields = await _archiveList.Fields;
                        _selectedFieldCache = fields.ToList();
                    }
                }

                return contentDirectory;
            });
        }

        #region properties

        public ArchiveRepository Repo
        {
            get => _repo;
            set => _repo = value;
        }

        public ArchiveSnap Snap
        {
            get => _snap;
            set => _snap = value;
        }

        #endregion

        // View properties

        #region View properties

        public string StatusMessage {
            get => _statusMessage;
            set
            {
               _statusMessage = value;
               OnPropertyChanged("StatusMessage");
            }
        }

        //
        // Summary:
        //      Search text placeholder
        //
        public string PlaceHolderSearchText
        {
            get { return _placeHolderSearchText; }
            set
            {
                _placeHolderSearchText = value;
                OnPropertyChanged("PlaceHolderSearchText");
            }
        }

        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
            }
        }

        public string SnapName
        {
            get { return _snapName; }
            set
            {
                _snapName = value;
                OnPropertyChanged("SnapName");
            }
        }

        public DateTime SnapTime
        {
            get { return _snapTime; }
            set
            {
                _snapTime = value;
                OnPropertyChanged("SnapTime");
            }
        }

        public string SubTitle
        {
            get
            {
                return _subTitle;
            }
            set
            {
                _subTitle = value;
                OnPropertyChanged("SubTitle");
            }
        }

        /// <summary>
        /// Also sets the sub-view: inside the flyout it is hidden with an "Auto" share, outside it
        /// is shown with a "1*" share.
        /// </summary>
        public bool IsItInsideFlyout
        {
            get { return _isItInsideFlyout; }
            set
            {
                _isItInsideFlyout = value;
                OnPropertyChanged("IsItInsideFlyout");
                if (_isItInsideFlyout)
                {
                    ShowSubView = false;
                    SubViewScreenShare = "Auto";
                }
                else
                {
                    ShowSubView = true;
                    SubViewScreenShare = "1*";
                }
            }
        }

        public string SubViewScreenShare
        {
            get { return _subViewScreenShare; }
            set
            {
                _subViewScreenShare = value;
                OnPropertyChanged("SubViewScreenShare");
            }
        }

        public bool ShowSubView
        {
            get { return _showSubView; }
            set
            {
                _showSubView = value;
                OnPropertyChanged("ShowSubView");
            }
        }

        /// <summary>
        /// Holds a bool despite the name; it is backed by _showSnapSearchColumn.
        /// </summary>
        public bool SnapSearchVisibility
        {
            get { return _showSnapSearchColumn; }
            set
            {
                _showSnapSearchColumn = value;
                OnPropertyChanged("SnapSearchVisibility");
            }
        }


        // page view service
        public IArchiveExplorerPageViewService PageViewService { get; }

        // list view model
        public ArchiveListViewModel MasterListViewModel
        {
            get { return _masterListViewModel; }
        }

        // breadcrumb view model
        public ArchiveBreadcrumbViewModel BreadcrumbViewModel
        {
            get { return _breadcrumbViewModel; }
        }

        // Detail view model
        public ArchiveDetailViewModel DetailViewModel
        {
            get { return _detailViewModel; }
        }

        // 
        // selected archive web and list cache
        //
        public ArchiveListCache ContainingArchiveList
        {
            // The list set by UpdateViewTitleWithArchiveList or found by
            // MoveArchiveContentToLocalFolder; null at the web level or after a web change.
            get { return _archiveList; }
        }

        // A sequence of selected fields
        public IEnumerable<ArchiveFieldCache> SelectedFields
        {
            get
            {
                // Null until the first web or list update, because _selectedFieldCache starts
                // null; after that, an empty or filled sequence.
                return _selectedFieldCache?.AsEnumerable();
            }
        }

        /// <summary>
        /// Empty unless Initialize received a snapshot.
        /// </summary>
        public string SnapFolderPath
        {
            get { return _snapFolderPath; }
        }

        #endregion
    }
}
