/*
 * Wraps one archive repository with a bindable list of action view models and a flag saying
 * whether the repository has items. The repository is fixed at construction and exposed read-only;
 * setting Actions or HasItems calls OnPropertyChanged.
 */
using System.Collections.ObjectModel;
using Core.Archive;
using Core.ViewModel;

namespace Manager.ViewModel
{
    public sealed class ArchiveRepoActionViewModel : ViewModelBase
    {
        private bool hasItems;
        private ObservableCollection<ActionItemViewModel> actionItems;
        private readonly ArchiveRepository _repo;

        public ArchiveRepoActionViewModel(ArchiveRepository repo)
        {
            _repo = repo;
            actionItems = new ObservableCollection<ActionItemViewModel>();
        }

        public ArchiveRepository Repo => _repo;
        public ObservableCollection<ActionItemViewModel> Actions
        {
            get => actionItems;
            set
            {
                // Replacing the whole collection notifies here, while adding to it relies on the
                // ObservableCollection's own change events.
                actionItems = value;
                OnPropertyChanged();
            }
        }
        public bool HasItems
        {
            get => hasItems;
            set
            {
                hasItems = value;
                OnPropertyChanged();
            }
        }
    }
}
