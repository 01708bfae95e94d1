/*
 * View model for an archive search page. It builds the search indexes by running a crawler for
 * every archive repository, then fills a repository list and, for the chosen repository, a
 * snapshot list found on disk. Searches go to SearchListViewModel, scoped to all repositories, one
 * repository, or one snapshot. Picking a repository name reloads its snapshots, which in turn
 * selects a snapshot. Each selection change recomputes whether the search button and the snapshot
 * combo are enabled. In both lists a synthetic "All ..." entry sits at index 0 only when real
 * entries exist, and index 0 is read as the "all" scope.
 */
using Core.Archive;
using Core.FileSystem;
using Core.Search;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace Manager.ViewModel
{
    public class SearchPageViewModel : ViewModelBase
    {
        private int selectedRepoIndex;       
        private string selectedRepoName;
        private string repoScope;        
        private string toReadableTime;

        private string _searchText = string.Empty;
        private string _statusMessage = string.Empty;
        /// <summary>
        /// Index into AllSnapshots; 0 means the "All Snapshots" entry when that entry is present.
        /// </summary>
        private int selectedSnapShot = 0;
        private Snapshot selectedSnapName = null;        
        private bool isSnapComboEnabled = false;
        private bool isSearchButtonEnabled = false;
        /// <summary>
        /// While true, IsSearchable returns false, so the search button stays disabled during index
        /// building.
        /// </summary>
        private bool isLoading = false;
        private bool isVersionHistoryPanelVisible = false;
        private ObservableCollection<string> repositories = new ObservableCollection<string>();
        private ObservableCollection<Snapshot> snaps = new ObservableCollection<Snapshot>();
        private RelayCommand _searchCommand;
        private RelayCommand _refreshCommand;
        private RelayCommand _clearCommand;
        private SearchListViewModel _masterListViewModel;
        private readonly ArchiveDetailViewModel _detailViewModel;
        private bool _showDetailPane = false;
        private bool _isItInsideFlyout = true;
        /// <summary>
        /// Star-sizing strings for the two layout columns, switched together by IsItInsideFlyout.
        /// </summary>
        private string _mainViewScreenShare = "3*";
        private string _detailViewScreenShare = "Auto";

        /// <summary>
        /// One snapshot folder of a repository's index. InternalName is the folder name used for
        /// searching, and DisplayName is a local-time rendering of it when the name parses as a
        /// timestamp.
        /// </summary>
        public sealed class Snapshot
        {
            internal Snapshot(string internalName)
            {                
                InternalName = internalName;

                var convertedDate = DateTime.MinValue;
                // The text is read as UTC and kept as UTC kind, so ToLocalTime shifts it into the
                // machine's zone. A name that does not match the pattern, such as the synthetic
                // "All Snapshots" entry, shows unchanged.
                if (DateTime.TryParseExact(internalName, "yyyyMMdd-HHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal | System.Globalization.DateTimeStyles.AdjustToUniversal, out convertedDate))
                {
                    DateTime dt = convertedDate.ToLocalTime();
                    DisplayName = dt.ToShortDateString() + " " + dt.ToShortTimeString();
                }
                else
                {
                    DisplayName = InternalName;
                }
                
            }
            public string InternalName { get; set; }
            public string DisplayName { get; set; }
        }

        public SearchPageViewModel()
        {
            this._searchText = string.Empty;
            this.selectedRepoName = string.Empty;
            this.selectedSnapName = null;            
            this.isSearchButtonEnabled = false;
            this.repositories = new ObservableCollection<string>();
            this.snaps = new ObservableCollection<Snapshot>();
            // Both child view models must exist before any setter runs, because SelectedRepoIndex,
            // SelectedRepoName and SelectedSnapIndex write straight into MasterListViewModel.
            this._masterListViewModel = new SearchListViewModel(this);
            this._detailViewModel = new ArchiveDetailViewModel(this);
        }

        public string SearchText
        {
            get { return _searchText; }
            set { _searchText = value; OnPropertyChanged(nameof(SearchText));
                // Each edit of the search term re-evaluates the button, so a blank term disables
                // it at once.
                this.IsSearchButtonEnabled = this.IsSearchable();
            }
        }

        public string StatusMessage
        {
            get { return _statusMessage; }
            set { _statusMessage = value; OnPropertyChanged(nameof(StatusMessage)); }
        }

        public int SelectedRepoIndex
        {
            get { return selectedRepoIndex; }
            set
            {
                selectedRepoIndex = value;
                OnPropertyChanged(nameof(SelectedRepoIndex));
                // The archive-name column is shown only in the all-repositories scope, where
                // results can come from several repositories.
                this.MasterListViewModel.ShowArchiveNameColumn = (selectedRepoIndex == 0);
            }
        }

        public string SelectedRepoName
        {
            get { return selectedRepoName; }
            set
            {
                // Snapshots reload only when the name really changes, but the enable flags and
                // column visibility below are recomputed on every assignment. LoadAllSnaps is not
                // awaited, so the snapshot list fills in later and its own SelectedSnapName
                // assignment refreshes the flags again.
                if (selectedRepoName != value)
                {
                    selectedRepoName = value;
                    OnPropertyChanged(nameof(SelectedRepoName));
                    this.LoadAllSnaps(new ArchiveRepository(value));
                }

                this.IsSearchButtonEnabled = this.IsSearchable();
                this.IsSnapComboEnabled = this.IsBrowsingArchiveSnapshot();
                // The snapshot-name column shows when "All Snapshots" is chosen or the combo is
                // disabled, the cases where results may span snapshots.
                this.MasterListViewModel.ShowSnapNameColumn = ((SelectedSnapIndex == 0) || (!this.isSnapComboEnabled));
            }
        }

        /// <summary>
        /// A repository name to preselect. SelectRepoScope consumes it once and then blanks the
        /// field.
        /// </summary>
        public string RepoScopeName
        {
            get { return repoScope; }
            set
            {
                repoScope = value;
                OnPropertyChanged(nameof(RepoScopeName));
            }
        }

        public int SelectedSnapIndex
        {
            get { return selectedSnapShot; }
            set { selectedSnapShot = value;
                OnPropertyChanged(nameof(SelectedSnapIndex));
                this.MasterListViewModel.ShowSnapNameColumn = ((SelectedSnapIndex == 0) || (!this.isSnapComboEnabled));
            }
        }
        public Snapshot SelectedSnapName
        {
            get { return selectedSnapName; }
            set
            {
                // The enable flags below are recomputed even when the same snapshot is assigned
                // again.
                if (selectedSnapName != value)
                {
                    selectedSnapName = value;
                    OnPropertyChanged(nameof(SelectedSnapName));
                }

                this.IsSearchButtonEnabled = this.IsSearchable();
                this.IsSnapComboEnabled = this.IsBrowsingArchiveSnapshot();
            }
        }

        public bool IsSnapComboEnabled
        {
            get { return isSnapComboEnabled; }
            set
            {
                isSnapComboEnabled = value;
                OnPropertyChanged(nameof(IsSnapComboEnabled));
            }
        }

        public ObservableCollection<string> AllRepositories
        {
            get { return repositories; }
            set
            {
                repositories = value;
                OnPropertyChanged(nameof(AllRepositories));
            }
        }

        public ObservableCollection<Snapshot> AllSnapshots
        {
            get { return snaps; }
            set
            {
                snaps = value;
                OnPropertyChanged(nameof(AllSnapshots));
            }
        }

        public SearchListViewModel MasterListViewModel
        {
            get { return _masterListViewModel; }
            set
            {
                _masterListViewModel = value;
                OnPropertyChanged(nameof(MasterListViewModel));
            }
        }

        public ICommand SearchCommand
        {
            get
            {
                // The command is created once and cached. It disables the button and clears old
                // results, then picks the scope: repository index 0 searches everything, snapshot
                // index 0 searches the whole selected repository, and any other snapshot index
                // searches that snapshot by its InternalName. Task.Run with an async lambda
                // returns the inner task, so the await waits for the search itself to finish.
                return _searchCommand ?? (_searchCommand = new RelayCommand(async _ =>
                {
                    this.StatusMessage = "Searching...";
                    this.IsSearchButtonEnabled = false;
                    this.MasterListViewModel.ClearItems();

                    try
                    {
                        if (this.SelectedRepoIndex == 0)
                        {
                            await Task.Run(() => this.MasterListViewModel.SearchAsync(this.SearchText));
                        }
                        else
                        {
                            if (this.SelectedSnapIndex == 0)
                            {
                                await Task.Run(() => this.MasterListViewModel.SearchAsync(this.SearchText, this.selectedRepoName));
                            }
                            else
                            {
                                await Task.Run(() => this.MasterListViewModel.SearchAsync(this.SearchText, this.selectedRepoName, this.selectedSnapName.InternalName));
                            }
                        }                        
                    }
                    catch (Exception ex)
                    {
                        // Failures are logged together with the search term and do not propagate
                        // out of the command.
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "SearchCommand", this._searchText, ex.Message);
                    }
                    finally
                    {
                        this.StatusMessage = string.Empty;
                        // The button is re-enabled unconditionally here, not through IsSearchable.
                        this.IsSearchButtonEnabled = true;
                    }
                }));
            }
        }

        public ICommand RefreshCommand
        {
            get
            {
                // Reloads the repository and snapshot lists without re-running the index crawlers.
                return _refreshCommand ?? (_refreshCommand = new RelayCommand(async _ =>
                {                    
                    await LoadAllReposAsync();
                }));
            }
        }

        public ICommand ResetCommand
        {
            get
            {
                return _clearCommand ?? (_clearCommand = new RelayCommand(async _ =>
                {                    
                    // Clearing the text first disables the search button through the SearchText
                    // setter. Results are then cleared after the repository list has been rebuilt.
                    this.SearchText = string.Empty;
                    await LoadAllReposAsync();
                    this.MasterListViewModel.ArchiveItems.Clear();
                }));
            }
        }

        public bool IsSearchButtonEnabled
        {
            get { return isSearchButtonEnabled; }
            set
            {
                isSearchButtonEnabled = value;
                OnPropertyChanged(nameof(IsSearchButtonEnabled));
            }
        }

        /// <summary>
        /// The indexes are built before the repository list loads, so the snapshot scan triggered
        /// by the first repository selection runs after every crawler has finished.
        /// </summary>
        public async Task LoadAsync()
        {
            try
            {                
                await this.CommenceSearchIndexAsync();                
                await this.LoadAllReposAsync();
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "LoadAsync", ex.Message);
            }
        }

        public async Task CommenceSearchIndexAsync()
        {
            try
            {
                // The field is set without a change notification. The button state is refreshed
                // only in the finally block, once isLoading is false again.
                this.isLoading = true;
                this.StatusMessage = "Preparing search index";

                this.MasterListViewModel.ClearItems();

                var allCrawlerTasks = new List<Task>();

                // A crawler is started for every enumerated repository and its task collected, so
                // all crawls run concurrently. Task.WhenAll waits for all of them, and a failure
                // in any one ends up in the catch below.
                await ArchiveRepository.EnumerateReposAsync((ArchiveRepository r) =>
                {
                    ArchiveRepositoryCrawler crawler = new ArchiveRepositoryCrawler(r);
                    allCrawlerTasks.Add(crawler.StartAsync());
                });
                
                this.StatusMessage = "Indexes are being prepared. Please wait...";
                await Task.WhenAll(allCrawlerTasks);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "CommenceSearchIndexAsync", ex.Message);
            }
            finally
            {
                // Runs on success or failure, so the page never stays stuck in the loading state.
                this.StatusMessage = string.Empty;
                this.isLoading = false;
                this.IsSearchButtonEnabled = this.IsSearchable();
            }
        }

        public bool IsItInsideFlyout
        {
            get => _isItInsideFlyout;
            set
            {
                _isItInsideFlyout = value;
                OnPropertyChanged(nameof(IsItInsideFlyout));
                // Inside a flyout the detail pane is hidden and the main view takes the full width
                // ("*" against "0"). Otherwise the split is 3* to 1*, giving the main view three
                // quarters and the detail pane one quarter.
                if (_isItInsideFlyout)
                {
                    this.ShowSubView = false;
                    this.MainViewScreenShare = "*";
                    this.SubViewScreenShare = "0";
                }
                else
                {
                    this.ShowSubView = true;
                    this.MainViewScreenShare = "3*";
                    this.SubViewScreenShare = "1*";
                }
            }
        }

        public string MainViewScreenShare
        {
            get => _mainViewScreenShare;
            set { _mainViewScreenShare = value; OnPropertyChanged(nameof(MainViewScreenShare)); }
        }

        /// <summary>
        /// Backed by toReadableTime; the only logic here is change notification.
        /// </summary>
        public string SnapShotText
        {
            get { return toReadableTime; }
            set
            {
                toReadableTime = value;
                OnPropertyChanged(nameof(SnapShotText));
            }
        }

        public string SubViewScreenShare
        {
            get => _detailViewScreenShare;
            set { _detailViewScreenShare = value; OnPropertyChanged(nameof(SubViewScreenShare)); }
        }

        public bool ShowSubView
        {
            get => _showDetailPane;
            set
            {
                _showDetailPane = value;
                OnPropertyChanged(nameof(ShowSubView));
            }
        }
        public bool VersionHistoryPanelVisible
        {
            get { return this.isVersionHistoryPanelVisible; }
            set
            {
                this.isVersionHistoryPanelVisible = value; OnPropertyChanged(nameof(VersionHistoryPanelVisible));
            }
        }

        public ArchiveDetailViewModel DetailViewModel => _detailViewModel;

        /// <summary>
        /// Both collections are cleared and refilled in place, so the instances bound to the view
        /// stay the same. "All Repositories" is added at index 0 only when at least one repository
        /// exists, which lines up with the SelectedRepoIndex == 0 checks for the all-repositories
        /// scope.
        /// </summary>
        private async Task LoadAllReposAsync()
        {
            try
            {
                this.repositories.Clear();
                this.snaps.Clear();

                await ArchiveRepository.EnumerateReposAsync((ArchiveRepository repo) =>
                {
                    this.repositories.Add(repo.ArchiveSettings.Name);
                });

                if (this.repositories.Count > 0)
                {
                    this.repositories.Insert(0, "All Repositories");
                }

                this.SelectRepoScope();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "LoadAllRepos",ex.Message);
            }
        }

        /// <summary>
        /// Same reload as LoadAllReposAsync, except no "All Repositories" entry is inserted, so
        /// index 0 here is a real repository.
        /// </summary>
        private async Task LoadSelectedRepo()
        {
            try
            {                
                this.repositories.Clear();
                this.snaps.Clear();

                await ArchiveRepository.EnumerateReposAsync((ArchiveRepository repo) =>
                {
                    this.repositories.Add(repo.ArchiveSettings.Name);
                });

                this.SelectRepoScope();
                                
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "LoadSelectedRepo", ex.Message);
            }
        }

        /// <summary>
        /// With no pending scope, the first entry is selected: the "All Repositories" entry, or
        /// null if the list is empty. With a scope, the name is matched case-insensitively, and a
        /// miss selects null. The scope is then cleared, so the next reload falls back to the first
        /// entry.
        /// </summary>
        public void SelectRepoScope()
        {
            if(string.IsNullOrWhiteSpace(this.repoScope) == true)
            {
                this.SelectedRepoName = this.repositories.FirstOrDefault();
                return;
            }

            this.SelectedRepoName = this.repositories.FirstOrDefault(r => r.Equals(this.repoScope, StringComparison.InvariantCultureIgnoreCase));
            this.repoScope = string.Empty;
        }

        /// <summary>
        /// Declared async void, so callers cannot await it, and every exception must be caught and
        /// logged here. A snapshot is any subfolder of the repository's folder under the search
        /// index root that contains the index database file, and the folder name becomes its
        /// InternalName.
        /// </summary>
        private async void LoadAllSnaps(ArchiveRepository repo)
        {
            try
            {
                this.snaps.Clear();

                string idxroot = System.IO.Path.Combine(Core.Product.SearchIndexFolder, repo.ArchiveSettings.Name);

                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                if (traversor.IsDirectory(idxroot))
                {
                    // One completed Continue task is reused for every entry, so the traversal
                    // never stops early.
                    Task<FileSystemTraversalCallbackResult> result = Task.FromResult(FileSystemTraversalCallbackResult.Continue);
                    await traversor.TraverseAsync(idxroot, FileSystemTraversalOption.Folders, (entry, path, literal) => {
                        string indexRoot = entry.FullName + "\\" + ArchiveRepositoryCrawler.INDEXDB_FILE_NAME;
                        if(traversor.IsFile(indexRoot))
                        {                            
                            this.snaps.Add(new Snapshot(entry.Name));
                        }

                        return result;
                    }, "*.*");
                }

                if (this.snaps.Count > 0)
                {
                    // The synthetic entry has a non-blank InternalName, so IsSearchable accepts
                    // it. The search command then checks SelectedSnapIndex == 0 to search the
                    // whole repository instead of a snapshot of that name.
                    this.snaps.Insert(0, new Snapshot("All Snapshots"));
                }

                // Selecting the first entry, or null when none was found, goes through the setter,
                // which recomputes the search button and combo state.
                this.SelectedSnapName = this.snaps.FirstOrDefault();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "SearchPageViewModel", "LoadAllSnaps", ex.Message, ex.StackTrace);
            }
        }        
        /// <summary>
        /// A search needs a non-blank term and no index build in progress. In the all-repositories
        /// scope nothing else is required. A specific repository also needs a repository name and a
        /// selected snapshot with a non-blank InternalName. For example, repository index 2 with an
        /// empty snapshot list leaves SelectedSnapName null, so the result is false.
        /// </summary>
        private bool IsSearchable()
        {
            //not searchable when there is no search term
            if (string.IsNullOrWhiteSpace(this._searchText) == true)
                return false;

            //not searchable whenever there is a loading activity going on
            if (isLoading == true)
                return false;

            switch(this.SelectedRepoIndex)
            {
                case 0: // all archives selected
                    return true;
                default: //specific archive selected
                    return ((string.IsNullOrWhiteSpace(this.selectedRepoName) == false) &&
                        (string.IsNullOrWhiteSpace(this.selectedSnapName?.InternalName) == false));
            }
            
        }
        /// <summary>
        /// The snapshot combo is enabled only when a specific repository (index above 0) is
        /// selected and it yielded a snapshot with a non-blank name. The all-repositories scope, or
        /// a repository with no snapshots, leaves it disabled.
        /// </summary>
        private bool IsBrowsingArchiveSnapshot()
        {
            return ((this.SelectedRepoIndex > 0) &&
                    (!string.IsNullOrWhiteSpace(this.SelectedSnapName?.InternalName)));
        }
    }
}
