using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;
using Core.Archive;
using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    ///     View model for the home page
    /// </summary>
    public class HomePageViewModel : ViewModelBase
    {
        private ICommand _commandReload;
        private bool _isFocused;
        private RepoViewModel _selectedRepoItem;
        private readonly object _syncRepos;
        private ObservableCollection<RepoViewModel> _vmRepos;
        private bool hasReposLoaded;

        /// <summary>
        ///     Initializes a new instance of the <see cref="HomePageViewModel" /> class.
        /// </summary>
        public HomePageViewModel()
        {
            _vmRepos = new ObservableCollection<RepoViewModel>();
            _syncRepos = new object();

            // Lets LoadReposAsync add repositories from a worker thread while the view is bound to
            // the collection; every writer must take _syncRepos or run where the binding engine
            // allows.
            BindingOperations.EnableCollectionSynchronization(_vmRepos, _syncRepos);
        }

        /// <summary>
        ///     Gets or sets the repos.
        /// </summary>
        /// <value>The repos.</value>
        public ObservableCollection<RepoViewModel> Repos
        {
            get => _vmRepos;
            set
            {
                _vmRepos = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets the selected repository item.
        /// </summary>
        /// <value>The selected repository item.</value>
        public RepoViewModel SelectedRepoItem
        {
            get => _selectedRepoItem;
            set
            {
                _selectedRepoItem = value;
                // Stats load on a pool thread, so selecting a row never blocks the UI; a failed
                // load is logged inside LoadStatsAsync, not thrown here.
                if (_selectedRepoItem != null)
                        Task.Run(async () => await _selectedRepoItem.LoadStatsAsync());
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets or sets a value indicating whether this instance is focused.
        /// </summary>
        /// <value><c>true</c> if this instance is focused; otherwise, <c>false</c>.</value>
        public bool IsFocused
        {
            get => _isFocused;
            set
            {
                _isFocused = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets a value indicating whether this instance has repos loaded.
        /// </summary>
        /// <value><c>true</c> if this instance has repos loaded; otherwise, <c>false</c>.</value>
        public bool HasReposLoaded
        {
            get => hasReposLoaded;
            set
            {
                hasReposLoaded = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Gets the reload command.
        /// </summary>
        /// <value>The reload command.</value>
        public ICommand ReloadCommand
        {
            get
            {
                return _commandReload ?? (_commandReload = new RelayCommand(async obj =>
                {
                    await LoadReposAsync();
                    // Reloads stats of the item selected after LoadReposAsync, which is the first
                    // repository or null when none exist.
                    if (_selectedRepoItem != null) await _selectedRepoItem?.LoadStatsAsync();
                }));
            }
        }

        /// <summary>
        ///     Loads the repositories.
        /// </summary>
        internal Task LoadReposAsync()
        {
            // Cleared under the same lock that was registered for collection synchronization,
            // before the background enumeration starts adding.
            HasReposLoaded = false;
            lock (_syncRepos)
            {
                _vmRepos.Clear();
            }
            return Task.Run(async () =>
            {
                // NewRepo runs on the pool thread and takes the lock itself when adding to
                // _vmRepos.
                await ArchiveRepository.EnumerateReposAsync(repo => NewRepo(repo));
                // Selecting the first repository also starts its stats load; with no repositories
                // the selection becomes null and nothing loads.
                SelectedRepoItem = _vmRepos.FirstOrDefault();
                IsFocused = true;
                HasReposLoaded = true;
            });
        }

        /// <summary>
        ///     news the repo.
        /// </summary>
        /// <param name="repo">The repo.</param>
        /// <returns>RepoViewModel.</returns>
        internal RepoViewModel NewRepo(ArchiveRepository repo)
        {
            var rvm = new RepoViewModel(repo);
            lock (_syncRepos)
            {
                _vmRepos.Add(rvm);
            }
            return rvm;
        }

        /// <summary>
        ///     The listed view model of the repository, added to the list when it is not there yet
        ///     (a repository just created).
        /// </summary>
        internal RepoViewModel GetRepoViewModel(ArchiveRepository repo)
        {
            return _vmRepos.FirstOrDefault(r => string.Equals(r.Name, repo.ArchiveSettings.Name, StringComparison.OrdinalIgnoreCase)) ?? NewRepo(repo);
        }

        private async Task DoLoadCommand()
        {
            await _selectedRepoItem.LoadStatsAsync();
        }
    }
}
