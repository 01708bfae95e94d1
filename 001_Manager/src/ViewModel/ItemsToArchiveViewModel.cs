/*
 * Shows the ordered list of content sources to archive and keeps it in step with
 * _settings.ContentSources. The constructor builds one item view model per source, AddItem and the
 * remove command change both lists, and each move command reorders the observable list and then
 * rewrites ContentSources in the new order. Move commands ignore parameters that are not
 * ArchiveItemViewModel and select the moved item. The open command passes the item's Url to
 * Process.Start and logs failures. Remove hides the new-archive panel once the repository stats
 * show a recorded snapshot run.
 */
namespace Manager.ViewModel
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Diagnostics;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;
    using Core.Archive.Models;
    using Core.ViewModel;

    public sealed class ItemsToArchiveViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts collapsed. Within this class, only the remove command sets it, and only to
        /// Collapsed.
        /// </summary>
        private Visibility _newArchiveRepoVisibility = Visibility.Collapsed;
        /// <summary>
        /// Its ContentSources list is changed in place by add, remove and reorder, so anyone
        /// holding the same settings object sees those changes.
        /// </summary>
        private ArchiveSettings _settings;
        private ArchiveItemViewModel _selectedArchiveItem;
        private RepositoryPageViewModel _repoPageViewModel;
        private SharePointExplorerPageViewModel _explorerViewModel;
        private ObservableCollection<ArchiveItemViewModel> _archiveItems;

        private RelayCommand _moveTopCommand;
        private RelayCommand _moveLastCommand;
        private RelayCommand _moveUpCommand;
        private RelayCommand _moveDownCommand;
        private RelayCommand _openCommand;
        private RelayCommand _removeCommand;

        public ItemsToArchiveViewModel(ArchiveSettings settings, RepositoryPageViewModel repoPageViewModel)
        {
            _settings = settings;
            _archiveItems = new ObservableCollection<ArchiveItemViewModel>();
            // The move-down command is created here rather than on first read, so the ?? in its
            // getter returns this instance.
            _moveDownCommand = new RelayCommand(item => MoveItemDown(item as ArchiveItemViewModel));
            _repoPageViewModel = repoPageViewModel;
            // Must run after _settings and _archiveItems are assigned, because it reads the first
            // and fills the second.
            InitItems();
        }

        public ObservableCollection<ArchiveItemViewModel> ArchiveItems
        {
            get
            {
                return _archiveItems;
            }
            set
            {
                // After a replacement, the next move rewrites ContentSources from the new
                // collection's items.
                _archiveItems = value;
                OnPropertyChanged("ArchiveItems");
            }
        }

        public ArchiveItemViewModel SelectedArchiveItem
        {
            get
            {
                return _selectedArchiveItem;
            }
            set
            {
                _selectedArchiveItem = value;
                OnPropertyChanged("SelectedArchiveItem");
            }
        }

        public RepositoryPageViewModel RepoPageViewModel
        {
            get
            {
                return _repoPageViewModel;
            }
            set
            {
                _repoPageViewModel = value;
            }
        }

        public SharePointExplorerPageViewModel ExplorerViewModel
        {
            get
            {
                return _explorerViewModel;
            }
            set
            {
                _explorerViewModel = value;
            }
        }

        public ICommand MoveItemToTopCommand
        {
            get
            {
                return _moveTopCommand ??
                   (_moveTopCommand = new RelayCommand(item =>
                   {
                       MoveItemToTop(item as ArchiveItemViewModel);
                   }));
            }
        }

        public ICommand MoveItemToLastCommand
        {
            get
            {
                return _moveLastCommand ??
                   (_moveLastCommand = new RelayCommand(item =>
                   {
                       MoveItemToLast(item as ArchiveItemViewModel);
                   }));
            }
        }

        public ICommand MoveItemUpCommand
        {
            get
            {
                return _moveUpCommand ??
                   (_moveUpCommand = new RelayCommand(item =>
                   {
                       MoveItemUp(item as ArchiveItemViewModel);
                   }));
            }
        }

        public ICommand MoveItemDownCommand
        {
            get
            {
                return _moveDownCommand ??
                   (_moveDownCommand = new RelayCommand(item =>
                   {
                       MoveItemDown(item as ArchiveItemViewModel);
                   }));
            }
        }

        public ICommand OpenItemCommand
        {
            get
            {
                return _openCommand ??
                   (_openCommand = new RelayCommand(a => {
                       try
                       {
                           // A parameter that is not an ArchiveItemViewModel causes a
                           // NullReferenceException, which is caught and logged like any
                           // Process.Start failure.
                           Process.Start((a as ArchiveItemViewModel).Url);
                       } catch(Exception ex)
                       {
                           ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ItemsToArchiveViewModel), nameof(OpenItemCommand), ex.Message);
                       }
                   }));
            }
        }

        public ICommand RemoveItemCommand
        {
            get
            {
                return _removeCommand ??
                   (_removeCommand = new RelayCommand(item =>
                   {
                       // A parameter that is not an ArchiveItemViewModel throws here, and no catch
                       // surrounds it. Remove takes out the first matching model from the settings
                       // and then the item from the view.
                       ArchiveSource model = (item as ArchiveItemViewModel).Model;
                       _settings.ContentSources.Remove(model);
                       _archiveItems.Remove(item as ArchiveItemViewModel);
                       // DateTime.MinValue means no snapshot run has been recorded. Otherwise the
                       // panel for a new repository is hidden.
                       if (RepoPageViewModel.StatsViewModel.LastSnapRunOn != DateTime.MinValue)
                       {
                           NewArchiveRepoVisibility = Visibility.Collapsed;
                       }
                   }));
            }
        }

        private bool _isFocused;
        public bool IsFocused
        {
            get
            {
                return _isFocused;
            }
            set
            {
                _isFocused = value;
                OnPropertyChanged("IsFocused");
            }
        }

        private bool _scrollToTopItem;
        /// <summary>
        /// Set to true by InitItems. Nothing in this class resets it.
        /// </summary>
        public bool ScrollToTopItem { get
            {
                return _scrollToTopItem;
            }
            set
            {
                _scrollToTopItem = value;
                OnPropertyChanged("ScrollToTopItem");
            }
        }

        /// <summary>
        /// Rewrites ContentSources in the current order of _archiveItems.
        /// </summary>
        private void SyncSourceOrder()
        {
            // Clearing and re-adding makes ContentSources match the displayed order exactly, at a
            // cost proportional to the list length.
            _settings.ContentSources.Clear();
            foreach (var item in _archiveItems)
            {
                _settings.ContentSources.Add(item.Model);
            }
        }

        /// <summary>
        /// Reordering changes _archiveItems and then rewrites ContentSources in the same order.
        /// </summary>
        private void MoveItemToTop(ArchiveItemViewModel archiveItem)
        {
            if (archiveItem != null)
            {
                // An item not in the collection gives -1, which Move rejects with an exception. An
                // item already at index 0 causes no change and no reselection.
                int index = _archiveItems.IndexOf(archiveItem);
                if (index != 0)
                {
                    _archiveItems.Move(index, 0);
                    SyncSourceOrder();
                    SelectedArchiveItem = archiveItem;
                }
            }
        }

        private void MoveItemUp(ArchiveItemViewModel archiveItem)
        {
            if (archiveItem != null)
            {
                int index = _archiveItems.IndexOf(archiveItem);
                // At index 0 the target would be -1, so nothing moves. At index 3 the item moves
                // to 2.
                int upIndex = index - 1;
                if (upIndex >= 0)
                {
                    _archiveItems.Move(index, upIndex);
                    SyncSourceOrder();
                    SelectedArchiveItem = archiveItem;
                }
            }
        }

        private void MoveItemDown(ArchiveItemViewModel archiveItem)
        {
            if (archiveItem != null)
            {
                int index = _archiveItems.IndexOf(archiveItem);
                // With 4 items, an item at index 3 would target 4, which is not below Count, so it
                // stays put.
                int downIndex = index + 1;
                if (downIndex < _archiveItems.Count)
                {
                    _archiveItems.Move(index, downIndex);
                    SyncSourceOrder();
                    SelectedArchiveItem = archiveItem;
                }
            }
        }

        private void MoveItemToLast(ArchiveItemViewModel archiveItem)
        {
            if (archiveItem != null)
            {
                int index = _archiveItems.IndexOf(archiveItem);
                // An item already last is left alone, so ContentSources is not rewritten.
                int lastIndex = _archiveItems.Count - 1;
                if (lastIndex != index)
                {
                    _archiveItems.Move(index, lastIndex);
                    SyncSourceOrder();
                    SelectedArchiveItem = archiveItem;
                }
            }
        }

        private void InitItems()
        {
            foreach (var source in _settings.ContentSources)
            {
                _archiveItems.Add(new ArchiveItemViewModel(source));
            }
            // Selects the first source, or null when the settings have no sources.
            SelectedArchiveItem = _archiveItems.FirstOrDefault();
            ScrollToTopItem = true;
        }

        public void AddItem(ArchiveSource source)
        {
            // Appends to both lists, so their order stays the same. The selection is not changed.
            _settings.ContentSources.Add(source);
            _archiveItems.Add(new ArchiveItemViewModel(source));
        }
        public Visibility NewArchiveRepoVisibility
        {
            get { return _newArchiveRepoVisibility; }
            set
            {
                _newArchiveRepoVisibility = value;
                OnPropertyChanged("NewArchiveRepoVisibility");
            }
        }
    }
}
