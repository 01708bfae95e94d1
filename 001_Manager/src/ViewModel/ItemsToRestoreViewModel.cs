/*
 * Keeps an ordered, bindable list of restore items in step with the restore settings' RestoreItems
 * list, which it shares with the home page view model passed to the constructor. The constructor
 * loads one view model per existing setting item and selects the first. AddItem, RemoveItem and
 * the remove command change both lists together. The move commands reorder the view collection and
 * then rebuild the settings list from it, so after each move the settings order matches what the
 * user sees. The remove command also updates the home page's restore button and the sidebar badge
 * count.
 */
using Core.Restore.Models;
using Core.ViewModel;
using Manager.Utilities;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    public sealed class ItemsToRestoreViewModel : ViewModelBase
    {
        #region Private Members

        RestoreItemViewModel _selectedRestoreItem;
        RestoreSettings _restoreSettings;
        SharePointExplorerPageViewModel _explorerViewModel;
        ObservableCollection<RestoreItemViewModel> _restoreItems;
        bool _newRestoreButtonVisibility;

        bool _isFocused;
        bool _scrollToTopItem;

        /// <summary>
        /// This is the home page that owns the shared settings; the remove command toggles its
        /// restore button.
        /// </summary>
        RestoreHomePageViewModel _viewModel;

        private RelayCommand _moveUpCommand;
        private RelayCommand _moveDownCommand;
        private RelayCommand _moveTopCommand;
        private RelayCommand _moveBottomCommand;
        private RelayCommand _removeItemCommand;
        private RelayCommand _openItemCommand;

        SPClaimsContext _context;
        #endregion

        #region Private Members

        /// <summary>
        /// Example: with [A, B, C], moving C up moves index 2 to 1, giving [A, C, B], and the
        /// settings are rebuilt in that order. The first item (new index -1) and an item not in the
        /// list (IndexOf -1, new index -2) leave everything unchanged.
        /// </summary>
        private void MoveItemUp(RestoreItemViewModel a)
        {
            if (a != null)
            {
                int currentIndex = _restoreItems.IndexOf(a);

                // Move the item up in the list
                int newIndex = currentIndex - 1;

                // Make sure it doesn't go out of bounds
                if (newIndex >= 0)
                {
                    _restoreItems.Move(currentIndex, newIndex);
                    SyncSettingsOrder();
                    SelectedRestoreItem = a;
                }
            }
        }

        /// <summary>
        /// The item must be in the collection: IndexOf returns -1, which is not 0, and Move(-1, 0)
        /// throws.
        /// </summary>
        private void MoveItemToTop(RestoreItemViewModel a)
        {
            if (a != null)
            {
                int currentIndex = _restoreItems.IndexOf(a);

                // Check if the item is already at the top
                if (currentIndex != 0)
                {
                    _restoreItems.Move(currentIndex, 0);
                    SyncSettingsOrder();
                    SelectedRestoreItem = a;
                }
            }
        }

        /// <summary>
        /// Moving the last item gives newIndex equal to Count, so it is a no-op. An item not in the
        /// list gives -1 + 1 = 0, which passes the check and makes Move throw, so callers must pass
        /// a contained item.
        /// </summary>
        private void MoveItemDown(RestoreItemViewModel a)
        {
            if (a != null)
            {
                int currentIndex = _restoreItems.IndexOf(a);

                // Move the item down in the list
                int newIndex = currentIndex + 1;

                // Make sure it doesn't go out of bounds
                if (newIndex < _restoreItems.Count)
                {
                    _restoreItems.Move(currentIndex, newIndex);
                    SyncSettingsOrder();
                    SelectedRestoreItem = a;
                }
            }
        }

        /// <summary>
        /// As with the other moves, the item must be contained; otherwise Move is called with index
        /// -1 and throws.
        /// </summary>
        private void MoveItemToLast(RestoreItemViewModel a)
        {
            if (a != null)
            {
                int currentIndex = _restoreItems.IndexOf(a);
                int lastIndex = _restoreItems.Count - 1;

                // Check if the item is already at the last position
                if (lastIndex != currentIndex)
                {
                    _restoreItems.Move(currentIndex, lastIndex);
                    SyncSettingsOrder();
                    SelectedRestoreItem = a;
                }
            }
        }

        /// <summary>
        /// Rewrites the settings queue in the order shown by the view collection.
        /// </summary>
        private void SyncSettingsOrder()
        {
            // The settings list is cleared and refilled from every view model's Model, so any
            // settings entry without a view model is dropped and the order becomes the view's
            // order.
            _restoreSettings.RestoreItems.Clear();
            foreach (var vm in _restoreItems)
            {
                _restoreSettings.RestoreItems.Add(vm.Model);
            }
        }

        /// <summary>
        /// With null settings the list stays empty and nothing is selected; otherwise the first
        /// item is selected and ScrollToTopItem is raised.
        /// </summary>
        void LoadItems()
        {
            if (_restoreSettings != null)
            {
                foreach (var item in _restoreSettings.RestoreItems)
                {
                    _restoreItems.Add(new RestoreItemViewModel(item));
                }

                SelectedRestoreItem = _restoreItems.FirstOrDefault();
                ScrollToTopItem = true;
            }
        }

        /// <summary>
        /// Appends to the end of both lists and selects the new item. Settings must be non-null,
        /// and the badge and restore button are not updated here.
        /// </summary>
        public void AddItem(RestoreItem item)
        {
            _restoreSettings.RestoreItems.Add(item);

            var viewModel = new RestoreItemViewModel(item);
            _restoreItems.Add(viewModel);

            SelectedRestoreItem = viewModel;
        }

        /// <summary>
        /// The model and its view model are passed separately and removed independently; nothing
        /// checks that they match, and the selection is not cleared.
        /// </summary>
        public void RemoveItem(RestoreItem item, RestoreItemViewModel restoreItemViewModel)
        {
            _restoreSettings.RestoreItems.Remove(item);
            _restoreItems.Remove(restoreItemViewModel);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Replacing the collection does not touch the settings list; the next move rebuilds
        /// settings from the new collection.
        /// </summary>
        public ObservableCollection<RestoreItemViewModel> RestoreItems
        {
            get { return _restoreItems; }
            set
            {
                _restoreItems = value;
                RaisePropertyChanged("RestoreItems");
            }
        }

        public RestoreItemViewModel SelectedRestoreItem
        {
            get { return _selectedRestoreItem; }
            set
            {
                _selectedRestoreItem = value;
                RaisePropertyChanged("SelectedRestoreItem");
            }
        }

        public RestoreHomePageViewModel RestoreHomePageViewModel
        {
            get { return _viewModel; }
            set { _viewModel = value; }
        }

        public SharePointExplorerPageViewModel ExplorerViewModel
        {
            get { return _explorerViewModel; }
            set { _explorerViewModel = value; }
        }

        public bool NewRestoreButtonVisibility
        {
            get { return _newRestoreButtonVisibility; }
            set
            {
                _newRestoreButtonVisibility = value;
                RaisePropertyChanged("NewRestoreButtonVisibility");
            }
        }

        public SPClaimsContext Context
        {
            get { return _context; }
            set { _context = value; }
        }

        /// <summary>
        /// Replacing the settings does not reload RestoreItems.
        /// </summary>
        public RestoreSettings Settings
        {
            get { return _restoreSettings; }
            set { _restoreSettings = value; }
        }

        #endregion

        /// <summary>
        /// Settings must be taken from the home page before LoadItems runs. The move-down command
        /// is built eagerly here, so its property getter returns this instance.
        /// </summary>
        public ItemsToRestoreViewModel(RestoreHomePageViewModel restoreHomePageViewModel)
        {
            _restoreSettings = restoreHomePageViewModel.Settings;
            _restoreItems = new ObservableCollection<RestoreItemViewModel>();

            _moveDownCommand = new RelayCommand(item => MoveItemDown(item as RestoreItemViewModel));
            _viewModel = restoreHomePageViewModel;
            LoadItems();
        }

        #region Commands Region

        /// <summary>
        /// Every move command casts its parameter with "as", so a parameter of any other type
        /// becomes null and the move does nothing.
        /// </summary>
        public ICommand MoveItemToTopCommand
        {
            get
            {
                if (_moveTopCommand == null)
                {
                    _moveTopCommand = new RelayCommand(item => MoveItemToTop(item as RestoreItemViewModel));
                }

                return _moveTopCommand;
            }
        }

        public ICommand MoveItemToLastCommand
        {
            get
            {
                if (_moveBottomCommand == null)
                {
                    _moveBottomCommand = new RelayCommand(item => MoveItemToLast(item as RestoreItemViewModel));
                }

                return _moveBottomCommand;
            }
        }

        public ICommand MoveItemUpCommand
        {
            get
            {
                if (_moveUpCommand == null)
                {
                    _moveUpCommand = new RelayCommand(item => MoveItemUp(item as RestoreItemViewModel));
                }

                return _moveUpCommand;
            }
        }

        public ICommand MoveItemDownCommand
        {
            get
            {
                if (_moveDownCommand == null)
                {
                    _moveDownCommand = new RelayCommand(item => MoveItemDown(item as RestoreItemViewModel));
                }

                return _moveDownCommand;
            }
        }

        public ICommand OpenItemCommand
        {
            get
            {
                if (_openItemCommand == null)
                {
                    // A null parameter, a null URL or a failed launch throws inside the try, so
                    // the error is logged rather than raised.
                    _openItemCommand = new RelayCommand(a =>
                    {
                        try
                        {
                            System.Diagnostics.Process.Start((a as RestoreItemViewModel).Url);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ItemsToRestoreViewModel), nameof(OpenItemCommand), ex.Message);
                        }
                    });
                }

                return _openItemCommand;
            }
        }

        public ICommand RemoveItemCommand
        {
            get
            {
                if (_removeItemCommand == null)
                {
                    // The parameter must be a RestoreItemViewModel; a null raises when Model is
                    // read, outside any try. Example: removing one of two items leaves one, which
                    // enables the restore button and sets the badge to 1; removing that one
                    // disables the button and sets the badge to 0.
                    _removeItemCommand = new RelayCommand(a =>
                    {
                        var raItem = a as RestoreItemViewModel;
                        _restoreSettings.RestoreItems.Remove(raItem.Model);
                        _restoreItems.Remove(a as RestoreItemViewModel);

                        if (_restoreItems.Count > 0)
                        {
                            _viewModel.EnableRestoreButton = true;
                        }
                        else
                        {
                            _viewModel.EnableRestoreButton = false;
                        }

                        AppSideBarHelper.RestoreItem.BadgeText = _restoreItems.Count;

                    }
                    );

                }

                return _removeItemCommand;
            }
        }

        #endregion

        public bool IsFocused
        {
            get { return _isFocused; }
            set
            {
                _isFocused = value;
                RaisePropertyChanged("IsFocused");
            }
        }

        public bool ScrollToTopItem
        {
            get
            {
                return _scrollToTopItem;
            }

            set
            {
                _scrollToTopItem = value;
                RaisePropertyChanged("ScrollToTopItem");
            }
        }
    }
}
