/*
 * Backs the snapshots page: LoadAllSnapsAsync fills Snapshots with every snap in Repo, newest
 * first, each wrapped with a reference back to this page, so Repo must be assigned before loading.
 * Name, Description, SelectedItem and IsFocused notify bindings on change, while Repo, Context and
 * RestoreItemsPageViewModel are plain storage without notification. ItemOpenCommand shows the
 * clicked snap's Name in a notification box.
 */
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows.Input;
using Core.Archive;
using Core.ViewModel;
using Pelvera.SharePoint.Core;
using Manager.Operation;
using Core.Archive.Models;
using System.Linq;
using Manager.Utilities;

namespace Manager.ViewModel
{
    public class SnapshotsPageViewModel : ViewModelBase
    {
        private string _description;
        private string _name;
        private bool _isFocused;
        private SnapViewModel selectedItem;
        private ObservableCollection<SnapViewModel> snapshots;
        private ArchiveRepository _repo;
        private SPClaimsContext _context;
        private RelayCommand itemOpenCommand;
        private readonly AsyncOperation loadingOperation;
        private RestoreItemsPageViewModel restoreItemsPageViewModel;

        public SnapshotsPageViewModel()
        {
            snapshots = new ObservableCollection<SnapViewModel>();
            loadingOperation = new AsyncOperation();
        }

        /// <summary>
        /// Replacing the collection notifies bindings; LoadAllSnapsAsync clears and fills whichever
        /// collection is current when it runs.
        /// </summary>
        public ObservableCollection<SnapViewModel> Snapshots
        {
            get => snapshots;
            set
            {
                snapshots = value;
                OnPropertyChanged(nameof(Snapshots));
            }
        }

        public ArchiveRepository Repo { get => _repo; set => _repo = value; }
        public string Name
        {
            get => _name;
            set
            {
                _name = value;
                OnPropertyChanged(nameof(Name));
            }
        }
        public string Description
        {
            get => _description;
            set
            {
                _description = value;
                OnPropertyChanged(nameof(Description));
            }
        }
        public SPClaimsContext Context { get => _context; set => _context = value; }
        public RestoreItemsPageViewModel RestoreItemsPageViewModel
        {
            get => restoreItemsPageViewModel;
            set
            {
                restoreItemsPageViewModel = value;
            }
        }
        public ICommand ItemOpenCommand
        {
            get
            {
                // Created once and cached; the parameter is expected to be a SnapViewModel, whose
                // Name is shown as text.
                itemOpenCommand = itemOpenCommand ?? new RelayCommand(obj =>
                {
                    NotificationBoxHelper.OpenNotification((obj as SnapViewModel).Name.ToString(), "Notification");
                });
                return itemOpenCommand;
            }
        }
        public SnapViewModel SelectedItem
        {
            get => selectedItem;
            set
            {
                selectedItem = value;
                OnPropertyChanged(nameof(SelectedItem));
            }
        }
        public bool IsFocused
        {
            get => _isFocused;
            set
            {
                _isFocused = value;
                OnPropertyChanged(nameof(IsFocused));
            }
        }

        public async Task LoadAllSnapsAsync()
        {
            // This local holds the repository's result and hides the snapshots field; items go
            // into the bound Snapshots property.
            var snapshots = await this._repo.Snaps;
            this.Snapshots.Clear();
            if (snapshots.Count > 0)
            {
                foreach (var snap in snapshots.OrderByDescending(a => a.SnapTime))
                {
                    var snapHandle = new SnapViewModel(this, snap);
                    Snapshots.Add(snapHandle);
                    // Each loading operation is awaited before the next snap is wrapped, so they
                    // run one at a time, newest first.
                    await this.loadingOperation.ExecuteAsync(snapHandle);
                }
            }
        }
    }
}
