/*
 * A view model for an activity log page that reads archive or restore job activity rows from a
 * per-snap SQLite index database and shows them in Done, Failed and Search tabs. The constructor
 * chosen fixes the mode, the index database path and the starting done and failed queries. Setting
 * SelectedTabIndex clears that tab's collection, resets the paging cursor and runs the starting
 * query. The paging commands build rowid-window queries and pass them to
 * LoadArchiveActivityLogAsync or LoadRestoreActivityLogAsync, which fill ActivityViewerViewModel's
 * collections and then call SetPaginationProperties. SuccessCount and ErrorCount from
 * GetRecordCount are the totals behind all paging decisions; status text and enabled flags are set
 * through the UI dispatcher because loads run on pool threads.
 */
namespace Manager.ViewModel
{
    using Core;
    using Core.Activity;
    using Core.Archive;
    using Core.Archive.Models;
    using Core.FileSystem;
    using Core.Restore;
    using Core.Utilities;
    using Core.ViewModel;
    using System;
    using System.Collections.Generic;
    using System.Data.SQLite;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Input;
    using Pelvera.SharePoint.Core.Extensions;

    /// <summary>
    /// Commands, tab changes and loaders share the mutable LowerLimit cursor and the tab
    /// collections on ActivityViewerViewModel, so the order of clearing, loading and reading counts
    /// matters throughout this class.
    /// </summary>
    public class ActivityLogPageViewModel : ViewModelBase
    {
        #region Members

        /// <summary>
        /// Page size: the LIMIT of the first page, the width of each rowid window, and the divisor
        /// used to compute page numbers.
        /// </summary>
        private const long MaxActivityRowCount = 50000;

        private ActivityLogViewerViewModel activitylogViewerViewModel;
        private RelayCommand searchCommand;
        private RelayCommand nextPageCommand;
        private RelayCommand lastPageCommand;
        private RelayCommand previousPageCommand;
        private RelayCommand firstPageCommand;
        private int selectedTabIndex;
        /// <summary>
        /// Only the archive constructor creates this, so GetArchiveJobStatistics works only on
        /// instances built with a snap.
        /// </summary>
        private readonly AsyncLazy<ArchiveJobStatistics> archiveJobStatisticsProvider;
        /// <summary>
        /// Only the snap-path constructor creates this, so GetRestoreJobStatistics works only on
        /// instances built that way.
        /// </summary>
        private readonly AsyncLazy<RestoreJobStatistics> restoreJobStatisticsProvider;

        #endregion Members

        #region Constructors

        /// <summary>
        /// Shared by both full constructors and runs first in each, so ActivityViewerViewModel
        /// exists before any other state is set. The arrow and title are shown only in archive
        /// mode.
        /// </summary>
        public ActivityLogPageViewModel(bool isArchiveJob)
        {
            this.activitylogViewerViewModel = new ActivityLogViewerViewModel();

            if (isArchiveJob)
            {
                this.ActivityLogTitle = "Archive Activity Log";
                this.ArrowVisibility = true;
                this.TitleVisibility = true;
            }
            else
            {
                this.ActivityLogTitle = "Restore Activity Log";
                this.ArrowVisibility = false;
                this.TitleVisibility = false;
            }
        }

        /// <summary>
        /// Archive-mode constructor: repoName becomes Title, which later serves as a folder segment
        /// of the index path and as the ArchiveRepository name used by Search. SnapPath is taken
        /// from the snap's folder, so the statistics loader can find the snap's Logs folder.
        /// </summary>
        public ActivityLogPageViewModel(ArchiveSnap snap, string snapDateTimeString, string doneQuery, string failedQuery, string repoName, bool isArchivejob)
            : this(isArchivejob)
        {
            this.snap = snap;
            this.SnapDateTimeString = snapDateTimeString;
            this.Title = repoName;
            this.SnapPath = snap.SnapFolderPath;
            this.IsArchiveJob = isArchivejob;
            this.CommonDoneQuery = doneQuery;
            this.CommonFailedQuery = failedQuery;
            // The statistics are not read here; loading starts on the first read of
            // GetArchiveJobStatistics.
            this.archiveJobStatisticsProvider = new AsyncLazy<ArchiveJobStatistics>(() =>
            {
                return this.LoadArchiveJobStatistics();
            }, LazyThreadSafetyMode.PublicationOnly);
        }

        /// <summary>
        /// Restore-mode constructor: no snap is stored, so LoadArchiveActivityLogAsync would return
        /// early on this instance, and Title is left unset.
        /// </summary>
        public ActivityLogPageViewModel(string snapPath, string snapDateTimeString, string doneQuery, string failedQuery, bool isArchiveJob)
            : this(isArchiveJob)
        {
            this.SnapPath = snapPath;
            this.SnapDateTimeString = snapDateTimeString;
            this.IsArchiveJob = isArchiveJob;
            this.CommonDoneQuery = doneQuery;
            this.CommonFailedQuery = failedQuery;
            this.restoreJobStatisticsProvider = new AsyncLazy<RestoreJobStatistics>(() =>
            {
                return this.LoadRestoreJobStatistics();
            }, LazyThreadSafetyMode.PublicationOnly);
        }

        #endregion Constructors

        #region Public Properties

        public ICommand FirstPageCommand
        {
            get
            {
                // Reloads the first page of the current tab. It resets LowerLimit to 1 and reads
                // at most MaxActivityRowCount matching rows with LIMIT and no rowid bound. Archive
                // rows are matched on Status and restore rows on Remarks, in both cases against
                // the tab name in SelectedtabItem.
                return this.firstPageCommand ?? (this.firstPageCommand = new RelayCommand(async (object obj) =>
                {
                    var query = string.Empty;
                    LowerLimit = 1;
                    var recordCount = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Count : this.ActivityViewerViewModel.ActivityFailedLogItems.Count;
                    var totalCount = this.SelectedTabIndex == 0 ? this.SuccessCount : this.ErrorCount;
                    // When the tab already holds every row (for example 30000 loaded of 30000 in
                    // total), there is no other page, so nothing is reloaded.
                    if (totalCount == recordCount)
                        return;
                    // The argument order is First, Previous, Next, Last; on the first page only
                    // Next and Last stay usable.
                    this.ChangeUIButtonsEnabled(false, false, true, true);
                    this.ClearItems();
                    if (this.IsArchiveJob)
                    {
                        query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} Limit {MaxActivityRowCount}";
                        await Task.Run(() => this.LoadArchiveActivityLogAsync(query));
                    }
                    else
                    {
                        query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} Limit {MaxActivityRowCount}";
                        await Task.Run(() => this.LoadRestoreActivityLogAsync(query));
                    }
                }));
            }
        }

        public ICommand LastPageCommand
        {
            get
            {
                // Jumps to the last page by reading everything from MaxActivityRowCount below the
                // tab total up to the largest possible rowid.
                return this.lastPageCommand ?? (this.lastPageCommand = new RelayCommand(async (object obj) =>
                {
                    var query = string.Empty;
                    // The last page starts MaxActivityRowCount below the tab's total count and is
                    // left open at the top. For example, 120000 done rows give rowids from 70000.
                    var LowerLimitForLastPage = 0L;

                    LowerLimitForLastPage = this.SelectedTabIndex == 0 ? this.SuccessCount - MaxActivityRowCount : this.ErrorCount - MaxActivityRowCount;
                    LowerLimit = LowerLimitForLastPage;
                    var upperLimit = this.SelectedTabIndex == 0 ? this.SuccessCount : this.ErrorCount;
                    var recordCount = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Count : this.ActivityViewerViewModel.ActivityFailedLogItems.Count;

                    // This return happens after LowerLimit has already been moved to the last-page
                    // start.
                    if (upperLimit == recordCount)
                        return;
                    // On the last page only First and Previous stay usable.
                    this.ChangeUIButtonsEnabled(true, true, false, false);
                    this.ClearItems();
                    if (this.IsArchiveJob)
                    {
                        query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForLastPage} and {long.MaxValue}";
                        await Task.Run(() => this.LoadArchiveActivityLogAsync(query));
                    }
                    else
                    {
                        query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForLastPage} and {long.MaxValue}";
                        await Task.Run(() => this.LoadRestoreActivityLogAsync(query));
                    }
                }));
            }
        }

        public ICommand PreviousPageCommand
        {
            get
            {
                // Steps back one window from the smallest rowid currently loaded in the tab.
                // Despite its name, upperLimit holds the lower bound of the new window.
                return this.previousPageCommand ?? (this.previousPageCommand = new RelayCommand(async (object obj) =>
                {
                    var query = string.Empty;
                    long LowerLimitForPreviousPage = 0;
                    // Min needs a non-empty collection; on an empty tab it throws
                    // InvalidOperationException out of the command.
                    LowerLimitForPreviousPage = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Min(a => a.ID) : this.ActivityViewerViewModel.ActivityFailedLogItems.Min(a => a.ID);
                    var recordCount = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Count : this.ActivityViewerViewModel.ActivityFailedLogItems.Count;
                    var totalCount = this.SelectedTabIndex == 0 ? this.SuccessCount : this.ErrorCount;
                    if (recordCount == totalCount)
                        return;
                    // The new window starts MaxActivityRowCount below the smallest loaded ID and
                    // never below 1. For example, a smallest ID of 120001 gives 70001; a smallest
                    // ID of 30000 gives 1.
                    var upperLimit = (LowerLimitForPreviousPage - MaxActivityRowCount) < 0 ? 1 : LowerLimitForPreviousPage - MaxActivityRowCount;
                    LowerLimit = upperLimit;
                    this.ClearItems();
                    if (this.IsArchiveJob)
                    {
                        // With a start of 70001 the window 70001 to 120001 is read and every
                        // button stays enabled. A start of 50000 or less reloads the first page
                        // with LIMIT, disabling First and Previous.
                        if (upperLimit > MaxActivityRowCount)
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} and rowid between {upperLimit} and {LowerLimitForPreviousPage}";
                            this.ChangeUIButtonsEnabled(true, true, true, true);
                        }
                        else if (upperLimit <= MaxActivityRowCount)
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} Limit {MaxActivityRowCount}";
                            this.ChangeUIButtonsEnabled(false, false, true, true);
                        }
                        else
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} and rowid between {upperLimit} and 0";
                        }
                        await Task.Run(() => this.LoadArchiveActivityLogAsync(query));
                    }
                    else
                    {
                        if (upperLimit > MaxActivityRowCount)
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} and rowid between {upperLimit} and {LowerLimitForPreviousPage}";
                            this.ChangeUIButtonsEnabled(true, true, true, true);
                        }
                        else if (upperLimit <= MaxActivityRowCount)
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} Limit {MaxActivityRowCount}";
                            this.ChangeUIButtonsEnabled(false, false, true, true);
                        }
                        else
                        {
                            query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} and rowid between {upperLimit} and 0";
                        }
                        await Task.Run(() => this.LoadRestoreActivityLogAsync(query));
                    }
                }));
            }
        }

        public ICommand NextPageCommand
        {
            get
            {
                // Steps forward one window from the largest rowid currently loaded. The rows
                // remaining are computed as the tab total minus that ID, which treats rowids as
                // running counts of the tab's rows.
                return this.nextPageCommand ?? (this.nextPageCommand = new RelayCommand(async (object obj) =>
                {
                    var query = string.Empty;
                    long LowerLimitForNextPage = 0;
                    // Max throws InvalidOperationException on an empty collection, as Min does in
                    // PreviousPageCommand.
                    LowerLimitForNextPage = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Max(a => a.ID) : this.ActivityViewerViewModel.ActivityFailedLogItems.Max(a => a.ID);
                    var recordCount = this.SelectedTabIndex == 0 ? this.ActivityViewerViewModel.ActivityDoneLogItems.Count : this.ActivityViewerViewModel.ActivityFailedLogItems.Count;
                    var totalCount = this.SelectedTabIndex == 0 ? this.SuccessCount : this.ErrorCount;

                    if (recordCount == totalCount)
                        return;

                    var nextPageRemainingRowCount = this.SelectedTabIndex == 0 ? this.SuccessCount - LowerLimitForNextPage : this.ErrorCount - LowerLimitForNextPage;

                    // With 70000 rows left, the window is 50000 to 100000 and Next stays enabled.
                    // With 50000 or fewer left, the range is left open at the top and only First
                    // and Previous remain.
                    var upperLimit = LowerLimitForNextPage + MaxActivityRowCount;

                    // When no rows remain (zero or a negative difference), the collection is not
                    // cleared and nothing is loaded.
                    if (nextPageRemainingRowCount > 0)
                    {
                        this.ClearItems();
                        if (this.IsArchiveJob)
                        {
                            // SQL BETWEEN includes both ends, so the window runs from the current
                            // largest ID through that ID plus MaxActivityRowCount.
                            if (nextPageRemainingRowCount > MaxActivityRowCount)
                            {
                                query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForNextPage} and {upperLimit}";
                                this.ChangeUIButtonsEnabled(true, true, true, true);
                            }
                            else
                            {
                                // The range is left open at the top, so every later row of the tab is included.
                                var lastRowID = long.MaxValue;
                                query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE Status match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForNextPage} and {lastRowID}";
                                this.ChangeUIButtonsEnabled(true, true, false, false);
                            }
                            await Task.Run(() => this.LoadArchiveActivityLogAsync(query));
                        }
                        else
                        {
                            if (nextPageRemainingRowCount > MaxActivityRowCount)
                            {
                                query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForNextPage} and {upperLimit}";
                                this.ChangeUIButtonsEnabled(true, true, true, true);
                            }
                            else
                            {
                                // The range is left open at the top, as in the archive branch.
                                var lastRowID = long.MaxValue;
                                query = $"SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE Remarks match {this.SelectedtabItem.Quoted()} and rowid between {LowerLimitForNextPage} and {lastRowID}";
                                this.ChangeUIButtonsEnabled(true, true, false, false);
                            }
                            await Task.Run(() => this.LoadRestoreActivityLogAsync(query));
                        }
                    }
                }));
            }
        }

        public ICommand SearchCommand
        {
            get
            {
                // Search is async void, so the command returns before the search finishes and its
                // errors are handled inside Search.
                return this.searchCommand ?? (this.searchCommand = new RelayCommand(this.Search));
            }
        }

        /// <summary>
        /// No change notification is raised, so replacing the viewer after binding is not seen by
        /// the view.
        /// </summary>
        public ActivityLogViewerViewModel ActivityViewerViewModel
        {
            get
            {
                return this.activitylogViewerViewModel;
            }
            set
            {
                this.activitylogViewerViewModel = value;
            }
        }

        /// <summary>
        /// Reading this starts the archive statistics load, which also fills StartTime, EndTime and
        /// ElapsedTime. The task's result is null if loading failed.
        /// </summary>
        public Task<ArchiveJobStatistics> GetArchiveJobStatistics
        {
            get { return this.archiveJobStatisticsProvider.Value; }
        }

        /// <summary>
        /// Reading this starts the restore statistics load; its result is null if loading failed,
        /// as in LoadRestoreJobStatistics.
        /// </summary>
        public Task<RestoreJobStatistics> GetRestoreJobStatistics
        {
            get { return this.restoreJobStatisticsProvider.Value; }
        }

        /// <summary>
        /// The index is stored before OnTabSelectionChanged runs because that method reads
        /// SelectedTabIndex to choose the collection and the query. The load is not awaited, so the
        /// change notification is raised while loading is still under way. The continuation records
        /// the index that the load reports.
        /// </summary>
        public int SelectedTabIndex
        {
            get
            {
                return this.selectedTabIndex;
            }
            set
            {
                this.selectedTabIndex = value;
                this.OnTabSelectionChanged().ContinueWith(async Initializer =>
                {
                    this.initializedTabIndex = await Initializer;
                });

                this.NotifyPropertyChanged("SelectedTabIndex");
            }
        }

        /// <summary>
        /// Each change re-validates the text, so the search button is enabled only for non-blank
        /// input.
        /// </summary>
        public string SearchText
        {
            get
            {
                return this.searchText;
            }
            set
            {
                this.searchText = value;
                this.NotifyPropertyChanged("SearchText");
                this.IsSearchButtonEnabled = this.ValidateSearchText();
            }
        }

        public ArchiveSnap Snap
        {
            get
            {
                return this.snap;
            }
            set
            {
                this.snap = value;
                this.NotifyPropertyChanged("Snap");
            }
        }

        public string SnapPath
        {
            get
            {
                return this.snapPath;
            }
            set
            {
                this.snapPath = value;
                this.NotifyPropertyChanged("SnapPath");
            }
        }

        public string SnapDateTimeString
        {
            get
            {
                return this.snapDateTimeString;
            }
            set
            {
                this.snapDateTimeString = value;
                this.NotifyPropertyChanged("SnapDateTimeString");
            }
        }

        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                this.title = value;
                this.NotifyPropertyChanged("Title");
            }
        }

        public string StartTime
        {
            get
            {
                return this.startTime;
            }
            set
            {
                this.startTime = value;
                this.NotifyPropertyChanged("StartTime");
            }
        }

        public string EndTime
        {
            get
            {
                return this.endTime;
            }
            set
            {
                this.endTime = value;
                this.NotifyPropertyChanged("EndTime");
            }
        }

        public string ElapsedTime
        {
            get
            {
                return this.elapsedTime;
            }
            set
            {
                this.elapsedTime = value;
                this.NotifyPropertyChanged("ElapsedTime");
            }
        }

        /// <summary>
        /// Total rows of the Done tab, set by GetRecordCount. The paging commands compare it with
        /// the loaded count and derive last-page and remaining-row figures from it.
        /// </summary>
        public long SuccessCount
        {
            get
            {
                return this.successCount;
            }
            set
            {
                this.successCount = value;
                this.NotifyPropertyChanged("SuccessCount");
            }
        }

        /// <summary>
        /// Total rows of the Failed tab, set by GetRecordCount; used like SuccessCount when tab
        /// index 1 is selected.
        /// </summary>
        public long ErrorCount
        {
            get
            {
                return this.errorCount;
            }
            set
            {
                this.errorCount = value;
                this.NotifyPropertyChanged("ErrorCount");
            }
        }

        public bool IsArchiveJob
        {
            get
            {
                return this.isArchiveJob;
            }
            set
            {
                this.isArchiveJob = value;
                this.NotifyPropertyChanged("IsArchiveJob");
            }
        }

        public string StatusMessage
        {
            get
            {
                return this.statusMessage;
            }
            set
            {
                this.statusMessage = value;
                this.NotifyPropertyChanged("StatusMessage");
            }
        }

        /// <summary>
        /// Holds "Done", "Failed" or "Search"; the paging queries use it as the MATCH term.
        /// OnTabSelectionChanged writes the backing field directly, so no notification is raised
        /// there.
        /// </summary>
        public string SelectedtabItem
        {
            get
            {
                return this.selectedtabItem;
            }
            set
            {
                this.selectedtabItem = value;
                this.NotifyPropertyChanged("SelectedtabItem");
            }
        }

        public bool IsSearchButtonEnabled
        {
            get
            {
                return this.isSearchButtonEnabled;
            }
            set
            {
                this.isSearchButtonEnabled = value;
                this.NotifyPropertyChanged("IsSearchButtonEnabled");
            }
        }

        /// <summary>
        /// Derived by SetPaginationProperties from the largest loaded rowid.
        /// </summary>
        public long PageNumber
        {
            get
            {
                return this.pagenumber;
            }
            set
            {
                this.pagenumber = value;
                this.NotifyPropertyChanged("PageNumber");
            }
        }

        /// <summary>
        /// Derived by SetPaginationProperties from TotalRecordCount.
        /// </summary>
        public long TotalPage
        {
            get
            {
                return this.totalpage;
            }
            set
            {
                this.totalpage = value;
                this.NotifyPropertyChanged("TotalPage");
            }
        }

        /// <summary>
        /// The current tab's total, copied from SuccessCount or ErrorCount. After each load it
        /// decides whether paging is offered.
        /// </summary>
        public long TotalRecordCount
        {
            get
            {
                return this.totalrecordcount;
            }
            set
            {
                this.totalrecordcount = value;
                this.NotifyPropertyChanged("TotalRecordCount");
            }
        }

        public string ActivityLogTitle
        {
            get
            {
                return this.activityLogTitle;
            }
            set
            {
                this.activityLogTitle = value;
                this.NotifyPropertyChanged("ActivityLogTitle");
            }
        }

        public bool ArrowVisibility
        {
            get
            {
                return this.arrowVisibility;
            }
            set
            {
                this.arrowVisibility = value;
                this.NotifyPropertyChanged("ArrowVisibility");
            }
        }

        public bool TitleVisibility
        {
            get
            {
                return this.titleVisibility;
            }
            set
            {
                this.titleVisibility = value;
                this.NotifyPropertyChanged("TitleVisibility");
            }
        }

        /// <summary>
        /// Set by Search when a search starts; nothing in this class resets it.
        /// </summary>
        public bool IsSearchSelected
        {
            get
            {
                return this.isSearchSelected;
            }
            set
            {
                this.isSearchSelected = value;
                this.NotifyPropertyChanged("IsSearchSelected");
            }
        }

        public bool IsDoneEnabled
        {
            get
            {
                return this.isDoneEnabled;
            }
            set
            {
                this.isDoneEnabled = value;
                this.NotifyPropertyChanged("IsDoneEnabled");
            }
        }

        public bool IsFailedEnabled
        {
            get
            {
                return this.isFailedEnabled;
            }
            set
            {
                this.isFailedEnabled = value;
                this.NotifyPropertyChanged("IsFailedEnabled");
            }
        }

        /// <summary>
        /// Turned off while a load runs. After a load it is turned on only when the tab total
        /// exceeds one page.
        /// </summary>
        public bool IsPaginationEnabled
        {
            get
            {
                return this.isPaginationEnabled;
            }
            set
            {
                this.isPaginationEnabled = value;
                this.NotifyPropertyChanged("IsPaginationEnabled");
            }
        }

        public bool SearchTextEnabled
        {
            get
            {
                return this.searchTextEnabled;
            }
            set
            {
                this.searchTextEnabled = value;
                this.NotifyPropertyChanged("SearchTextEnabled");
            }
        }

        /// <summary>
        /// The four page-button flags are normally set together through ChangeUIButtonsEnabled.
        /// </summary>
        public bool IsFirstPageEnabled
        {
            get
            {
                return this.isFirstPageEnabled;
            }
            set
            {
                this.isFirstPageEnabled = value;
                this.NotifyPropertyChanged("IsFirstPageEnabled");
            }
        }

        public bool IsLastPageEnabled
        {
            get
            {
                return this.isLastPageEnabled;
            }
            set
            {
                this.isLastPageEnabled = value;
                this.NotifyPropertyChanged("IsLastPageEnabled");
            }
        }

        public bool IsPreviousPageEnabled
        {
            get
            {
                return this.isPreviousPageEnabled;
            }
            set
            {
                this.isPreviousPageEnabled = value;
                this.NotifyPropertyChanged("IsPreviousPageEnabled");
            }
        }

        public bool IsNextPageEnabled
        {
            get
            {
                return this.isNextPageEnabled;
            }
            set
            {
                this.isNextPageEnabled = value;
                this.NotifyPropertyChanged("IsNextPageEnabled");
            }
        }

        /// <summary>
        /// True only while the Search tab is selected or a search is running.
        /// </summary>
        public bool TabItemSearchVisibility
        {
            get
            {
                return this.tabItemSearchVisibility;
            }
            set
            {
                this.tabItemSearchVisibility = value;
                this.NotifyPropertyChanged("TabItemSearchVisibility");
            }
        }

        #endregion Public Properties

        #region Private Properties

        /// <summary>
        /// Always called through the dispatcher before a load touches the database.
        /// </summary>
        private void UpdateStatusMessage()
        {
            this.StatusMessage = "Please wait...";
            this.IsPaginationEnabled = false;
        }

        /// <summary>
        /// Called through the dispatcher when a load ends. A TotalRecordCount of 50000 leaves
        /// pagination off; 50001 turns it on.
        /// </summary>
        private void UpdateStatusMessageafter()
        {
            this.StatusMessage = string.Empty;
            this.IsPaginationEnabled = this.TotalRecordCount > MaxActivityRowCount;
        }

        /// <summary>
        /// Archive loads of the constructor-supplied queries; the ForPage variants run the same
        /// queries against the restore database.
        /// </summary>
        private Task LoadDoneActivityLogAsync() => this.LoadArchiveActivityLogAsync(this.CommonDoneQuery);

        private Task LoadDoneActivityLogAsyncForPage() => this.LoadRestoreActivityLogAsync(this.CommonDoneQuery);

        private Task LoadFailedActivityLogAsync() => this.LoadArchiveActivityLogAsync(this.CommonFailedQuery);

        private Task LoadFailedActivityLogAsyncForPage() => this.LoadRestoreActivityLogAsync(this.CommonFailedQuery);

        #endregion Private Properties

        #region Implementation

        /// <summary>
        /// Builds the activity index for the current job with the archive or restore crawler,
        /// showing progress text meanwhile. The loaders silently skip when no index database file
        /// is found. Any failure is logged and not rethrown, and the status text is cleared in
        /// every case.
        /// </summary>
        public async Task CommenceActivityIndexAsync()
        {
            try
            {
                this.StatusMessage = "Preparing activity index";

                // The list only ever holds the one crawler task chosen below.
                var tasks = new List<System.Threading.Tasks.Task>();

                if (this.IsArchiveJob)
                {
                    var archiveActivityCrawler = new ArchiveActivityCrawler(this.snap, this.title);
                    tasks.Add(archiveActivityCrawler.StartAsync());
                }
                else
                {
                    var restoreActivityCrawler = new RestoreActivityCrawler(this.SnapPath);
                    tasks.Add(restoreActivityCrawler.StartAsync());
                }

                this.StatusMessage = "Indexes are being prepared. Please wait...";

                await System.Threading.Tasks.Task.WhenAll(tasks);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "CommenceActivityIndexAsync", new[] { ex.Message });
            }
            finally
            {
                this.StatusMessage = string.Empty;
            }
        }

        /// <summary>
        /// Clears the collection that belongs to SelectedTabIndex: 0 is Done, 1 is Failed, and any
        /// other value is Search. Each collection is cleared under the viewer's matching lock
        /// object. Failures are logged and not rethrown.
        /// </summary>
        private void ClearItems()
        {
            try
            {
                switch (this.SelectedTabIndex)
                {
                    case 0:
                        lock (ActivityViewerViewModel._spDoneLockObject)
                        {
                            ActivityViewerViewModel.ActivityDoneLogItems.Clear();
                        }
                        break;

                    case 1:
                        lock (ActivityViewerViewModel._spFailedLockObject)
                        {
                            ActivityViewerViewModel.ActivityFailedLogItems.Clear();
                        }
                        break;

                    default:
                        lock (ActivityViewerViewModel._spSearchLockObject)
                        {
                            ActivityViewerViewModel.ActivitySearchLogItems.Clear();
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "ClearItems", new[] { ex.Message });
            }
        }

        /// <summary>
        /// Runs one query against the archive index at ArchiveActivityIndexFolder\Title\SnapName.
        /// The rows go into the Done collection for tab 0, or into the Failed collection for any
        /// other tab. The outer finally runs even after the early return for a missing snap, so the
        /// status text and pagination flag are always reset.
        /// </summary>
        internal async Task LoadArchiveActivityLogAsync(string query)
        {
            try
            {
                try
                {
                    if (this.snap == null)
                        return;

                    // The loaders are started through Task.Run, so bound properties are updated on
                    // the UI dispatcher rather than on the pool thread.
                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        this.UpdateStatusMessage();
                    }));

                    var archiveActivityDatabaseFilePath = Path.Combine(Path.Combine(Path.Combine(Product.ArchiveActivityIndexFolder, this.title), this.snap.SnapName), ArchiveActivityCrawler.INDEXDB_FILE_NAME);

                    // If the database file does not exist, no query runs, but pagination is still
                    // recomputed from the current collection.
                    if (FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).IsFile(archiveActivityDatabaseFilePath))
                    {
                        var connectionString = String.Format("Data Source={0}", archiveActivityDatabaseFilePath);

                        using (SQLiteConnection conn = new SQLiteConnection(connectionString))
                        {
                            await conn.OpenAsync();
                            using (var cmd = new SQLiteCommand(query, conn))
                            {
                                using (var reader = await cmd.ExecuteReaderAsync())
                                {
                                    if (this.SelectedTabIndex == 0)
                                    {
                                        // The three flags follow the order Done, Failed, Search,
                                        // as the call sites in this class use them.
                                        this.ActivityViewerViewModel.ToggleTabItemFlags(true, false, false);
                                        // ReadLogItemsFromReaderAsync returns the next LowerLimit, which
                                        // is kept for the following load.
                                        this.LowerLimit = await Task.Run(() => this.ActivityViewerViewModel.ReadLogItemsFromReaderAsync(reader, this.ActivityViewerViewModel.ActivityDoneLogItems, this.LowerLimit, this.SearchText));
                                    }
                                    else
                                    {
                                        this.ActivityViewerViewModel.ToggleTabItemFlags(false, true, false);
                                        this.LowerLimit = await Task.Run(() => this.ActivityViewerViewModel.ReadLogItemsFromReaderAsync(reader, this.ActivityViewerViewModel.ActivityFailedLogItems, this.LowerLimit, this.SearchText));
                                    }
                                }
                            }
                            conn.Close();
                        }
                    }
                    // With an empty collection, Max inside SetPaginationProperties throws, and the
                    // catch below logs it instead of updating the page figures.
                    this.SetPaginationProperties();
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "LoadArchiveActivityLog", "LoadArchiveActivityLog", new[] { ex.Message });
                }
            }
            finally
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.UpdateStatusMessageafter();
                }));
            }
        }

        /// <summary>
        /// Restore counterpart of LoadArchiveActivityLogAsync. The database sits under
        /// RestoreActivityIndexFolder in a folder named after the last segment of SnapPath. There
        /// is no snap check here; a missing file just skips the query.
        /// </summary>
        internal async Task LoadRestoreActivityLogAsync(string query)
        {
            try
            {
                try
                {
                    // Takes the last path segment, so @"C:\jobs\snap1" gives "snap1".
                    var snapName = Path.GetFileName(this.SnapPath);
                    var restoreFolderPath = Path.Combine(Product.RestoreActivityIndexFolder, snapName);
                    var databaseFilePath = Path.Combine(restoreFolderPath, RestoreActivityCrawler.INDEXDB_FILE_NAME);
                    var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        this.UpdateStatusMessage();
                    }));

                    if (traversor.IsFile(databaseFilePath))
                    {
                        var connectionString = String.Format("Data Source={0}", databaseFilePath);

                        using (SQLiteConnection conn = new SQLiteConnection(connectionString))
                        {
                            await conn.OpenAsync();
                            using (var cmd = new SQLiteCommand(query, conn))
                            {
                                using (var reader = await cmd.ExecuteReaderAsync())
                                {
                                    if (this.SelectedTabIndex == 0)
                                    {
                                        this.ActivityViewerViewModel.ToggleTabItemFlags(true, false, false);
                                        this.LowerLimit = await Task.Run(() => this.ActivityViewerViewModel.ReadLogItemsFromReaderAsync(reader, this.ActivityViewerViewModel.ActivityDoneLogItems, this.LowerLimit, this.SearchText));
                                    }
                                    else
                                    {
                                        this.ActivityViewerViewModel.ToggleTabItemFlags(false, true, false);
                                        this.LowerLimit = await Task.Run(() => this.ActivityViewerViewModel.ReadLogItemsFromReaderAsync(reader, this.ActivityViewerViewModel.ActivityFailedLogItems, this.LowerLimit, this.SearchText));
                                    }
                                }
                            }
                            conn.Close();
                        }
                    }
                    this.SetPaginationProperties();
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "LoadRestoreActivityLog", new[] { ex.Message });
                }
            }
            finally
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.UpdateStatusMessageafter();
                }));
            }
        }

        /// <summary>
        /// Reads two scalar counts over one connection and stores them as SuccessCount and
        /// ErrorCount. Each query must return an integer, since the result is cast to long. A null
        /// or other result type throws, and the exception is logged. When the file is missing, both
        /// counts keep their earlier values.
        /// </summary>
        internal async Task GetRecordCount(string doneQuery, string failedQuery, string dbFilePath)
        {
            try
            {
                if (FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).IsFile(dbFilePath))
                {
                    var connectionString = String.Format("Data Source={0}", dbFilePath);

                    using (SQLiteConnection conn = new SQLiteConnection(connectionString))
                    {
                        await conn.OpenAsync();
                        using (var cmd = new SQLiteCommand(doneQuery, conn))
                        {
                            var result = await cmd.ExecuteScalarAsync();
                            this.SuccessCount = (long)result;
                        }

                        using (var cmd = new SQLiteCommand(failedQuery, conn))
                        {
                            var result = await cmd.ExecuteScalarAsync();
                            this.ErrorCount = (long)result;
                        }
                        conn.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "LoadArchiveActivityLog", "GetRecordCount", new[] { ex.Message });
            }
        }

        /// <summary>
        /// Sets the four page buttons in the order First, Previous, Next, Last.
        /// </summary>
        internal void ChangeUIButtonsEnabled(bool isFirst, bool isPrevious, bool isNext, bool isLast)
        {
            this.IsFirstPageEnabled = isFirst;
            this.IsPreviousPageEnabled = isPrevious;
            this.IsNextPageEnabled = isNext;
            this.IsLastPageEnabled = isLast;
        }

        /// <summary>
        /// Worked example: a SuccessCount of 120000 gives TotalPage 120000 / 50000 + 1 = 3. A
        /// largest loaded ID of 100000 divides evenly and gives page 2; 100001 gives page 3. Max
        /// throws on an empty collection.
        /// </summary>
        internal void SetPaginationProperties()
        {
            var rowCount = this.SelectedTabIndex == 0 ? ActivityViewerViewModel.ActivityDoneLogItems.Max(a => a.ID) : ActivityViewerViewModel.ActivityFailedLogItems.Max(a => a.ID);
            this.TotalRecordCount = this.SelectedTabIndex == 0 ? this.SuccessCount : this.ErrorCount;

            this.TotalPage = (this.TotalRecordCount / MaxActivityRowCount) + 1;

            if (rowCount % MaxActivityRowCount == 0)
                this.PageNumber = rowCount / MaxActivityRowCount;
            else
                this.PageNumber = (rowCount / MaxActivityRowCount) + 1;
        }

        internal async Task SearchAsync(string query, string searchIndexFilePath)
        {
            try
            {
                if (FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).IsFile(searchIndexFilePath))
                {
                    var connectionString = String.Format("Data Source={0}", searchIndexFilePath);

                    using (SQLiteConnection conn = new SQLiteConnection(connectionString))
                    {
                        await conn.OpenAsync();
                        using (var cmd = new SQLiteCommand(query, conn))
                        {
                            cmd.Parameters.AddWithValue("@searchText", this.SearchText);
                            using (var reader = await cmd.ExecuteReaderAsync())
                            {
                                this.ActivityViewerViewModel.ToggleTabItemFlags(false, false, true);
                                this.LowerLimit = await Task.Run(() => this.ActivityViewerViewModel.ReadLogItemsFromReaderAsync(reader, this.ActivityViewerViewModel.ActivitySearchLogItems, this.LowerLimit, this.SearchText));
                            }
                        }
                        conn.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SearchPageViewModel", "SearchAsync", new[] { ex.Message });
            }
        }

        /// <summary>
        /// Reads the restore job statistics from SnapPath and copies the times to the bound
        /// properties. On failure it logs and returns null, which becomes the result of the lazy
        /// task.
        /// </summary>
        private async Task<RestoreJobStatistics> LoadRestoreJobStatistics()
        {
            try
            {
                var restoreJobStatistics = await RestoreJobStatistics.LoadProjectAsync(this.SnapPath);
                this.StartTime = restoreJobStatistics.StartTime;
                this.EndTime = restoreJobStatistics.EndTime;
                this.ElapsedTime = restoreJobStatistics.ElapsedTime;
                return restoreJobStatistics;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "LoadArchiveJobStatistics", new[] { ex.Message });
            }
            return null;
        }

        /// <summary>
        /// Reads the archive job statistics from the snap's Logs subfolder; for example,
        /// @"C:\jobs\snap1" gives @"C:\jobs\snap1\Logs". On failure it logs and returns null.
        /// </summary>
        private async Task<ArchiveJobStatistics> LoadArchiveJobStatistics()
        {
            try
            {
                var archiveJobStatistics = await ArchiveJobStatistics.LoadProjectAsync(Path.Combine(this.SnapPath, "Logs"));
                this.StartTime = archiveJobStatistics.StartTime;
                this.EndTime = archiveJobStatistics.EndTime;
                this.ElapsedTime = archiveJobStatistics.ElapsedTime;
                return archiveJobStatistics;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "LoadArchiveJobStatistics", new[] { ex.Message });
            }
            return null;
        }

        /// <summary>
        /// Resets the tab before loading: it clears its collection, returns the cursor to 1 and
        /// sets the buttons as on a first page. Done and Failed then run the constructor's queries
        /// in archive or restore mode. The Search tab loads nothing here, because its rows come
        /// from Search. The index is read again at the end, so the value returned is the one
        /// current when loading finished.
        /// </summary>
        private async Task<int> OnTabSelectionChanged()
        {
            try
            {
                this.ClearItems();
                this.LowerLimit = 1;
                this.ChangeUIButtonsEnabled(false, false, true, true);

                switch (this.SelectedTabIndex)
                {
                    case 0:
                        this.selectedtabItem = "Done";
                        this.TabItemSearchVisibility = false;
                        // Going through the property setter also disables the search button, since
                        // empty text fails validation.
                        this.SearchText = string.Empty;
                        this.IsPaginationEnabled = true;
                        if (this.IsArchiveJob)
                            await Task.Run(() => this.LoadDoneActivityLogAsync());
                        else
                            await Task.Run(() => this.LoadDoneActivityLogAsyncForPage());
                        break;

                    case 1:
                        this.selectedtabItem = "Failed";
                        this.TabItemSearchVisibility = false;
                        this.SearchText = string.Empty;
                        this.IsPaginationEnabled = true;
                        if (this.IsArchiveJob)
                            await Task.Run(() => this.LoadFailedActivityLogAsync());
                        else
                            await Task.Run(() => this.LoadFailedActivityLogAsyncForPage());
                        break;

                    default:
                        this.TabItemSearchVisibility = true;
                        this.selectedtabItem = "Search";
                        break;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ActivityLogPageViewModel", "OnTabSelectionChanged", new[] { ex.Message });
            }
            return this.SelectedTabIndex;
        }

        /// <summary>
        /// Runs a full-text search across the whole activity table and locks the tab and search
        /// controls while it runs. Blank text does nothing, although the finally block still
        /// re-enables the controls.
        /// </summary>
        private async void Search(object obj)
        {
            try
            {
                var query = string.Empty;
                if (!string.IsNullOrWhiteSpace(this.SearchText))
                {
                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        this.StatusMessage = "Searching Please wait...";
                        this.IsSearchButtonEnabled = false;
                        this.IsDoneEnabled = false;
                        this.IsFailedEnabled = false;
                        this.IsPaginationEnabled = false;
                        this.SearchTextEnabled = false;
                        this.TabItemSearchVisibility = true;
                        this.IsSearchSelected = true;
                        // The backing field is set instead of SelectedTabIndex, so no tab reload
                        // is triggered. The dispatcher call is awaited before ClearItems so that
                        // it sees index 2 and clears the Search collection.
                        this.selectedTabIndex = 2;
                        this.ActivityViewerViewModel.IsSearchTab = true;
                        this.LowerLimit = 1;
                    }));
                    this.ClearItems();

                    if (this.IsArchiveJob)
                    {
                        var archiveRepo = new ArchiveRepository(this.title);
                        // The search runs only when the repository exists and, ignoring case,
                        // lists a snap with this snap's name; otherwise the results stay empty.
                        if (archiveRepo.Exists())
                        {
                            if (((await archiveRepo.Snaps)
                                .FirstOrDefault(s => s.SnapName
                                .Equals(this.snap
                                .SnapName, StringComparison.InvariantCultureIgnoreCase)) != null))
                            {
                                var snapName = Path.Combine(Path.Combine(Product.ArchiveActivityIndexFolder, this.title), this.snap.SnapName);
                                var searchIndexFilePath = Path.Combine(snapName, ArchiveActivityCrawler.INDEXDB_FILE_NAME);
                                // MATCH against the table name rather than a column searches every
                                // indexed column of the full-text table.
                                query = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM archive_activity WHERE archive_activity match @searchText";
                                await Task.Run(() => this.SearchAsync(query, searchIndexFilePath));
                            }
                        }
                    }
                    else
                    {
                        // Derives the database path the same way LoadRestoreActivityLogAsync does,
                        // from the last segment of SnapPath.
                        var snapName = Path.GetFileName(this.SnapPath);
                        var restoreIndexFolderPath = Path.Combine(Product.RestoreActivityIndexFolder, snapName);
                        var restoreActivityIndexFilePath = Path.Combine(restoreIndexFolderPath, RestoreActivityCrawler.INDEXDB_FILE_NAME);
                        query = "SELECT rowid, Source, Target, Version, Size, Modified, Remarks, Status FROM restore_activity WHERE restore_activity match @searchText";
                        await Task.Run(() => this.SearchAsync(query, restoreActivityIndexFilePath));
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SearchPageViewModel", "SearchCommand", new[] { this.SearchText, ex.Message });
            }
            finally
            {
                // The finally block re-enables the tab and search controls, but pagination stays
                // off until a tab load turns it back on.
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.StatusMessage = "";
                    this.IsSearchButtonEnabled = true;
                    this.IsDoneEnabled = true;
                    this.IsFailedEnabled = true;
                    this.SearchTextEnabled = true;
                }));
            }
        }

        /// <summary>
        /// Returns false for null, empty or whitespace-only text such as " ", and true otherwise.
        /// </summary>
        private bool ValidateSearchText()
        {
            if (string.IsNullOrWhiteSpace(this.SearchText))
            {
                return false;
            }
            return true;
        }

        #endregion Implementation

        #region Fields

        /// <summary>
        /// The starting queries for the Done and Failed tabs, supplied by the constructors and run
        /// on every switch to those tabs.
        /// </summary>
        private string CommonDoneQuery;
        private string CommonFailedQuery;
        private string snapPath;
        private string snapDateTimeString;
        private string title;
        private string startTime;
        private string endTime;
        private string elapsedTime;
        private long successCount;
        private long errorCount;
        private bool isArchiveJob;
        private string statusMessage = string.Empty;
        private string selectedtabItem;
        private string searchText;
        private bool isSearchButtonEnabled;
        private long pagenumber;
        private long totalpage;
        private long totalrecordcount;
        private string activityLogTitle;
        private bool arrowVisibility = true;
        private bool titleVisibility = true;
        private bool tabItemSearchVisibility = false;
        private bool isSearchSelected;
        private bool isDoneEnabled = true;
        private bool isFailedEnabled = true;
        /// <summary>
        /// Controls start enabled until the first load or search changes them.
        /// </summary>
        private bool isPaginationEnabled = true;
        private bool searchTextEnabled = true;
        private bool isFirstPageEnabled = true;
        private bool isLastPageEnabled = true;
        private bool isPreviousPageEnabled = true;

        private bool isNextPageEnabled = true;
        /// <summary>
        /// Shared paging cursor: the commands and tab changes set it, each read passes it to
        /// ReadLogItemsFromReaderAsync, and the returned value replaces it.
        /// </summary>
        private long LowerLimit = 1;
        /// <summary>
        /// Written only by the SelectedTabIndex continuation, with the index reported when a tab
        /// load ends.
        /// </summary>
        private int initializedTabIndex;
        /// <summary>
        /// Null on instances built from a snap path, which makes LoadArchiveActivityLogAsync return
        /// without reading.
        /// </summary>
        private ArchiveSnap snap;

        #endregion Fields
    }
}
