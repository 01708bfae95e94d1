/*
 * Fills an observable collection bound to the view with the ten most recently created subfolders
 * of the product's restore folder, skipping one named "Settings". Each folder is wrapped in a
 * RestoreHistoryItemViewModel. The reload command reruns the same scan. LoadHistoriesAsync returns
 * void and runs synchronously on the caller's thread. Errors are logged, and HasItems is a
 * notifying flag that the loading code never sets.
 */
namespace Manager.ViewModel
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.IO;
    using System.Linq;
    using System.Windows.Input;
    using Core.ViewModel;
    using Core;

    public sealed class HistoryItemsViewModel : ActionItemViewModel
    {
        private bool _hasItems;
        /// <summary>
        /// The same instance lives for the whole life of the view model, so bindings stay attached.
        /// Reloads clear and refill it instead of replacing it.
        /// </summary>
        private readonly ObservableCollection<RestoreHistoryItemViewModel> _restoreHistories;
        private RelayCommand _reloadCommand;

        public HistoryItemsViewModel() : base("Recent Restore History")
        {
            _restoreHistories = new ObservableCollection<RestoreHistoryItemViewModel>();
        }

        public void LoadHistoriesAsync()
        {
            try
            {
                var rootHistory = new DirectoryInfo(Product.RestoreFolder);
                var list = new List<DirectoryInfo>();
                // Throws if the restore folder is missing. That happens before Clear, so the
                // previous list stays on screen.
                foreach (var dir in rootHistory.EnumerateDirectories())
                {
                    // This is an exact, case-sensitive name match.
                    if (dir.Name == "Settings")
                        continue;
                    list.Add(dir);
                }
                _restoreHistories.Clear();
                // Sorts newest first by UTC creation time and keeps at most ten folders, so with
                // 15 folders the 5 oldest are dropped.
                var items = list.OrderByDescending(a => a.CreationTimeUtc).Take(10).ToArray();
                foreach (var history in items)
                {
                    // If a constructor throws here, the collection is left partly filled with the
                    // items added so far.
                    var itemViewModel = new RestoreHistoryItemViewModel(history);
                    _restoreHistories.Add(itemViewModel);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(HistoryItemsViewModel), nameof(LoadHistoriesAsync), ex.Message);
            }
        }
        public ICommand ReloadCommand
        {
            get
            {
                return _reloadCommand ??
                  (_reloadCommand = new RelayCommand(obj =>
                  {
                      //Reload restore history
                      LoadHistoriesAsync();
                  }));
            }
        }
        public bool HasItems
        {
            get
            {
                return _hasItems;
            }
            set
            {
                _hasItems = value;
                OnPropertyChanged("HasItems");
            }
        }

        public ObservableCollection<RestoreHistoryItemViewModel> RestoreHistories { get { return _restoreHistories; } }
    }
}
