/*
 * Edits the list of source-to-target domain mappings held in a RestoreSettings object through a
 * bindable collection of rows. On construction the saved mappings are copied into rows and one
 * blank editable row is appended. The add command appends further blank rows, and the remove
 * command drops the row passed as its parameter. Saving rebuilds the settings list from the rows,
 * skipping any row that lacks either name, then persists it asynchronously. Each step logs its
 * exceptions through ErrorLogger instead of rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Core.ViewModel;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Core.Restore.Models;
using Manager.Model;

namespace Manager.ViewModel
{
    public class DomainMappingViewModel : ViewModelBase
    {
        /// <summary>
        /// Backing list for the grid. The helpers below work on this field directly, so a
        /// collection assigned through DomainMappingItems is the one they change.
        /// </summary>
        ObservableCollection<DomainMappingModel> _domainMappingItems = new ObservableCollection<DomainMappingModel>();
        private RestoreSettings _settings;
        RelayCommand _onRemoveCommand;
        RelayCommand _onSaveCommand;
        RelayCommand _onAddCommand;
        internal DomainMappingViewModel(RestoreSettings rs)
        {
            _settings = rs;
            LoadSettings();
        }

        /// <summary>
        /// A null or empty mapping list skips the copy, but the blank entry is still added, so the
        /// view starts with at least one editable row unless an exception is thrown first.
        /// </summary>
        private void LoadSettings()
        {
            try
            {
                if (_settings.DomainMapping != null && _settings.DomainMapping.Count > 0)
                {
                    foreach (var item in _settings.DomainMapping)
                    {
                        DomainMappingModel model = new DomainMappingModel();
                        model.SourceDomainName = item.Source;
                        model.TargetDomainName = item.Target;
                        DomainMappingItems.Add(model);

                    }
                }
                AddEmptyEntry();
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(DomainMappingViewModel), nameof(LoadSettings), ex.Message);
            }

        }
        public ObservableCollection<DomainMappingModel> DomainMappingItems
        {
            get
            {
                return _domainMappingItems;
            }
            set
            {
                _domainMappingItems = value;
                this.NotifyPropertyChanged(nameof(this.DomainMappingItems));
            }
        }

        public ICommand RemoveDomainCommand
        {
            get
            {
                return _onRemoveCommand ?? (_onRemoveCommand = new RelayCommand(obj =>
                     {
                        DomainMappingModel model = obj as DomainMappingModel;
                        if (model != null)
                         {
                            this.RemoveDomain(model);
                         }
                     }));
            }
        }
        public ICommand DomainMappingSettingsSaveCommand
        {
            get
            {
                return _onSaveCommand ?? (_onSaveCommand = new RelayCommand(async  obj =>
                    {
                        // The save runs only when the command receives a non-null parameter; the
                        // parameter's value is otherwise ignored.
                        if (obj != null)
                            await this.SaveDomainSettings();

                    }));
            }
        }
        /// <summary>
        /// The stored list is cleared and refilled, so rows removed in the view also disappear from
        /// the settings. A row with an empty source or target, such as the trailing blank row, is
        /// left out: rows (a→b), (c→empty) and (blank) save as just a→b.
        /// </summary>
        private async Task SaveDomainSettings()
        {
            try
            {
                _settings.DomainMapping.Clear();
                foreach (var item in DomainMappingItems)
                {
                    if (!string.IsNullOrEmpty(item.SourceDomainName) && !string.IsNullOrEmpty(item.TargetDomainName))
                    {
                        DomainMapping model = new DomainMapping();
                        model.Source = item.SourceDomainName;
                        model.Target = item.TargetDomainName;
                        _settings.DomainMapping.Add(model);
                    }
                }

                await _settings.SaveAsync();
                Utilities.NotificationBoxHelper.OpenNotification("Domain Mapping Settings Saved", 3, "Info");
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(DomainMappingViewModel), nameof(SaveDomainSettings), ex.Message);
            }

        }
        /// <summary>
        /// Removes the row by reference. Removing the row flagged IsLastItem leaves no row flagged
        /// until AddEmptyEntry runs again.
        /// </summary>
        private void RemoveDomain(DomainMappingModel domain)
        {
            try
            {
                this._domainMappingItems.Remove(domain);
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(DomainMappingViewModel), nameof(RemoveDomain), ex.Message);
            }
        }
        
        public ICommand AddNewDomainCommand
        {
            get
            {
                return _onAddCommand ?? (_onAddCommand = new RelayCommand(obj =>
                {
                    this.AddEmptyEntry();
                }));
            }
        }

        /// <summary>
        /// Keeps at most one row flagged IsLastItem: the flag moves from the current last row to
        /// the new blank, editable row appended at the end.
        /// </summary>
        private void AddEmptyEntry()
        {
           
            try
            {
                var exists = this._domainMappingItems.Where(m => m.IsLastItem).FirstOrDefault();
                if (exists != null)
                {
                    exists.IsLastItem = false;
                }
                DomainMappingModel model = new DomainMappingModel();
                model.CanEdit = true;
                model.IsLastItem = true;
                this._domainMappingItems.Add(model);
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(DomainMappingViewModel), nameof(AddEmptyEntry), ex.Message);
            }

        }



    }
}
