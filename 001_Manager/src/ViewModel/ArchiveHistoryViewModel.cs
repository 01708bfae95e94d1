/*
 * Builds the version history panel for one archived file: a title, a header row, a row for the
 * current item and a row for each stored version. Each row carries the file's mappable field
 * values. The toggle command flips the panel's visibility and, when given a FileSystemInfoCache,
 * reloads the rows through LoadVersionProperties before asking the view to scroll to the top.
 * ItemHistory is registered with WPF collection synchronization under _lockObject, which is taken
 * when the list is cleared. A failed load is logged and leaves the list empty.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using System.Data.SQLite;
using System.Data.Common;
using System.Timers;
using System.Windows.Data;

using Core.FileSystem;
using Core.ViewModel;
using Core.Archive;
using Core;

namespace Manager.ViewModel
{
    public sealed class ArchiveHistoryViewModel : ViewModelBase
    {
        private bool _versionHistoryPanelVisible;
        private string _versionHistoryFileName = string.Empty;
        /// <summary>
        /// Lock registered for ItemHistory in the constructor.
        /// </summary>
        private object _lockObject = new object();

        public ArchiveHistoryViewModel()
        {
            _itemHistory = new ObservableCollection<ArchiveItemHistoryViewModel>();

            BindingOperations.EnableCollectionSynchronization(_itemHistory, _lockObject);
        }

        public bool VersionHistoryPanelVisible
        {
            get
            {
                return _versionHistoryPanelVisible;
            }
            set
            {
                _versionHistoryPanelVisible = value;
                OnPropertyChanged("VersionHistoryPanelVisible");
            }
        }

        private bool _isVersionHistoryPanelFocused;
        public bool IsVersionHistoryPanelFocused
        {
            get
            {
                return _isVersionHistoryPanelFocused;
            }
            set
            {
                _isVersionHistoryPanelFocused = value;
                OnPropertyChanged("IsVersionHistoryPanelFocused");
            }
        }

        private bool _autoScrollToTopVersionHistoryPanel;
        public bool AutoScrollToTopVersionHistoryPanel
        {
            get
            {
                return _autoScrollToTopVersionHistoryPanel;
            }
            set
            {
                _autoScrollToTopVersionHistoryPanel = value;
                OnPropertyChanged("AutoScrollToTopVersionHistoryPanel");
            }
        }

        private RelayCommand _toggleHistoryPanelCommand;
        /// <summary>
        /// Returns the command that toggles the version history panel.
        /// </summary>
        public ICommand ToggleHistoryPanelCommand
        {
            // The command is created on first access and cached. The load runs on every toggle
            // with a file parameter, including a toggle that hides the panel. Focus is set
            // afterwards so it follows the new visibility.
            get { return _toggleHistoryPanelCommand ?? (_toggleHistoryPanelCommand = new RelayCommand(async (obj) =>
            {
                this.VersionHistoryPanelVisible = !this.VersionHistoryPanelVisible;

                if (obj is FileSystemInfoCache)
                {
                    FileSystemInfoCache fsCache = obj as FileSystemInfoCache;
                    await LoadVersionProperties(fsCache);

                    AutoScrollToTopVersionHistoryPanel = true;
                }

                this.IsVersionHistoryPanelFocused = VersionHistoryPanelVisible;
            }));
        }
        }

        /// <summary>
        /// Rows are collected in a local list and copied into ItemHistory only after every await
        /// has finished. An exception at any earlier step therefore leaves the panel cleared rather
        /// than half filled.
        /// </summary>
        public async Task LoadVersionProperties(FileSystemInfoCache file)
        {
            try
            {
                IList<FileSystemInfoVersion> fileVersions = file.FileVersions;
                
                // For an archive entity, the title shows the entity's name rather than the cache
                // entry's name.
                if (file.IsArchiveEntity)
                {
                    VersionHistoryFileName = "Version history - " + file.ArchiveEntity.Name;
                }
                else
                {
                    VersionHistoryFileName = "Version history - " + file.Name;
                }

                List<ArchiveItemHistoryProperty> historyProperties = new List<ArchiveItemHistoryProperty>();
                // If ContainingList is null, awaiting the null task throws. The outer catch then
                // logs the error and clears ItemHistory.
                List<ArchiveFieldCache> itemFields = await file.ContainingList?.Fields;

                foreach (var itemField in itemFields)
                {
                    // Fields for creation and editing are left out. Of the rest, only fields whose
                    // CanMapFieldAsync returns true get a history property, and each starts empty.
                    if (itemField.InternalName == "Created"
                        || itemField.InternalName == "Modified"
                        || itemField.InternalName == "Author"
                        || itemField.InternalName == "Editor")
                    {
                        continue;
                    }

                    if (await itemField.CanMapFieldAsync())
                    {
                        historyProperties.Add(new ArchiveItemHistoryProperty(itemField.InternalName, String.Empty));
                    }
                }

                List<ArchiveItemHistoryViewModel> fileHistory = new List<ArchiveItemHistoryViewModel>();

                string value = string.Empty;
                // One history property object per field is reused for every version. Each is
                // refilled from that version's property dictionary, with an empty string for a
                // field the version lacks, and the row is built before the next version overwrites
                // the values.
                foreach (var v in fileVersions)
                {
                    Dictionary<string, string> dic = await v.File.Properties;

                    foreach (ArchiveItemHistoryProperty h in historyProperties)
                    {
                        if (dic.TryGetValue(h.PropertyName, out value))
                        {
                            h.SetCurrentValue(value);
                        }
                        else
                        {
                            h.SetCurrentValue(String.Empty);
                        }
                    }

                    fileHistory.Add(new ArchiveItemHistoryViewModel(v, historyProperties, itemFields));
                }

                // After the stored versions, the same properties are filled from the current item,
                // so its row comes after every version row in fileHistory.
                Dictionary<string, string> lastDic = await file.Properties;
                
                foreach (ArchiveItemHistoryProperty h in historyProperties)
                {
                    if (lastDic.TryGetValue(h.PropertyName, out value))
                    {
                        h.SetCurrentValue(value);
                    }
                    else
                    {
                        h.SetCurrentValue(String.Empty);
                    }
                }

                ArchiveItemHistoryViewModel lastFileHistory = new ArchiveItemHistoryViewModel(file, historyProperties, itemFields);
                // The current item's row is labelled with the entity's version label plus "*", for
                // example "3.0*"; a file that is no archive entity is labelled "*" alone.
                lastFileHistory.VersionNo = file.ArchiveEntity?.VersionLabel + "*";
                fileHistory.Add(lastFileHistory);

                // The header row is appended last so that the reversal below puts it first.
                fileHistory.Add(
                               new ArchiveItemHistoryViewModel()
                               {
                                   IsHeader = true
                               }
                            );

                // Cleared under the lock registered for this collection.
                lock (_lockObject)
                {
                    this.ItemHistory.Clear();
                }

                // Reversing puts the header first, then the current item, then the stored versions
                // from the last in FileVersions to the first. Example: versions v1, v2 give
                // header, current, v2, v1.
                foreach (ArchiveItemHistoryViewModel h in fileHistory.Reverse<ArchiveItemHistoryViewModel>())
                {
                    this.ItemHistory.Add(h);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a null containing list, is logged and leaves the panel
                // with no rows. The title set earlier is kept.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveExplorerPageViewModel", "LoadVersionProperties", ex.Message);
                lock (_lockObject)
                {
                    this.ItemHistory.Clear();
                }
            }
        }

        public string VersionHistoryFileName
        {
            get
            {
                return _versionHistoryFileName;
            }
            set
            {
                _versionHistoryFileName = value;
                OnPropertyChanged("VersionHistoryFileName");
            }
        }

        /// <summary>
        /// Created in the constructor and registered for synchronization there. A list assigned
        /// through the setter is not registered by this class.
        /// </summary>
        private ObservableCollection<ArchiveItemHistoryViewModel> _itemHistory;
        public ObservableCollection<ArchiveItemHistoryViewModel> ItemHistory
        {
            get
            {
                return _itemHistory;
            }
            set
            {
                _itemHistory = value;
                OnPropertyChanged("ItemHistory");
            }
        }
    }
}
