/*
 * Loads activity log rows from a database reader into one of three bindable lists, for completed,
 * failed and search results, and tracks which of the three tabs is active. Each list is created
 * once in the constructor and registered with WPF collection synchronization under its own lock
 * object, so bindings can accept changes made off the UI thread. ReadLogItemsFromReaderAsync turns
 * each row into an ActivityLogItem and appends it to whichever list the caller passes. It numbers
 * the rows from a counter the caller supplies. ActivityLogItem is the row type these lists hold.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.SQLite;
using System.Data.Common;
using System.Text;
using System.Threading.Tasks;
using System.Timers;
using System.Windows.Data;

using Core.FileSystem;
using Core.ViewModel;

namespace Manager.ViewModel
{
    public class ActivityLogViewerViewModel : ViewModelBase
    {
        /// <summary>
        /// The completed tab starts selected; the other two flags start false.
        /// </summary>
        private bool _isDoneTab = true;
        private bool _isFailedTab;
        private bool _isSearchTab;

        private ObservableCollection<ActivityLogItem> _activityDoneLogItems;
        public ObservableCollection<ActivityLogItem> ActivityDoneLogItems
        {
            get
            {
                return _activityDoneLogItems;
            }
            set
            {
                _activityDoneLogItems = value;
                OnPropertyChanged("ActivityDoneLogItems");
            }
        }

        private ObservableCollection<ActivityLogItem> _activityFailedLogItems;
        public ObservableCollection<ActivityLogItem> ActivityFailedLogItems
        {
            get
            {
                return _activityFailedLogItems;
            }
            set
            {
                _activityFailedLogItems = value;
                OnPropertyChanged("ActivityFailedLogItems");
            }
        }

        private ObservableCollection<ActivityLogItem> _activitySearchLogItems;
        public ObservableCollection<ActivityLogItem> ActivitySearchLogItems
        {
            get
            {
                return _activitySearchLogItems;
            }
            set
            {
                _activitySearchLogItems = value;
                OnPropertyChanged("ActivitySearchLogItems");
            }
        }

        /// <summary>
        /// These locks are public so code outside this class can take the same lock that WPF uses
        /// when it reads the matching list. Each list has its own lock, so filling one tab does not
        /// block another.
        /// </summary>
        public object _spDoneLockObject = new object();
        public object _spFailedLockObject = new object();
        public object _spSearchLockObject = new object();

        public ActivityLogViewerViewModel()
        {
            _activityDoneLogItems = new ObservableCollection<ActivityLogItem>();
            _activityFailedLogItems = new ObservableCollection<ActivityLogItem>();
            _activitySearchLogItems = new ObservableCollection<ActivityLogItem>();

            // Registration ties each list instance to its lock object. Only these three instances
            // are registered, so a list assigned later through a setter is not covered by these
            // calls.
            BindingOperations.EnableCollectionSynchronization(_activityDoneLogItems, _spDoneLockObject);
            BindingOperations.EnableCollectionSynchronization(_activityFailedLogItems, _spFailedLockObject);
            BindingOperations.EnableCollectionSynchronization(_activitySearchLogItems, _spSearchLockObject);
        }

        /// <summary>
        /// Reads every remaining row of the reader and returns the counter after the last row, so a
        /// caller can pass it back in for the next batch and keep IDs increasing. Example:
        /// processCount 10 with three good rows gives IDs 10, 11 and 12 and returns 13. The reader
        /// is not disposed here.
        /// </summary>
        async internal Task<long> ReadLogItemsFromReaderAsync(DbDataReader reader, ObservableCollection<ActivityLogItem> logItems, long processCount, string searchText)
        {
            try
            {
                while (await reader.ReadAsync())
                {
                    // A row that throws is logged and skipped, and reading continues with the next
                    // row.
                    try
                    {
                        // Columns are read as strings and then parsed. A Modified value that fails
                        // to parse leaves the default DateTime.
                        DateTime modified = new DateTime();
                        DateTime.TryParse(reader.GetString(reader.GetOrdinal("Modified")), out modified);
                        // A parsed value without an offset has an unspecified kind, which
                        // ToLocalTime treats as UTC and shifts to the machine's time zone.
                        DateTime targetPathModified = modified.ToLocalTime();

                        long size = 0;
                        // Size text that is not a whole number, such as "abc", gives 0; "2048"
                        // gives 2048.
                        long.TryParse(reader.GetString(reader.GetOrdinal("Size")), out size);

                        // processCount advances when ID is assigned, before the remaining columns
                        // are read, so a row that throws on a later column still uses up its
                        // number. Modified is stored as text in the current culture's format.
                        logItems.Add(new ActivityLogItem()
                        {
                            ID = processCount++,
                            SourcePath = reader.GetString(reader.GetOrdinal("Source")),
                            TargetPath = reader.GetString(reader.GetOrdinal("Target")),
                            Version = reader.GetString(reader.GetOrdinal("Version")),
                            Size = size,
                            Modified = (targetPathModified).ToString(),
                            Remarks = reader.GetString(reader.GetOrdinal("Remarks")),
                            Status = reader.GetString(reader.GetOrdinal("Status")),
                            SearchText = searchText
                        });
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ActivityLogViewerViewModel", "ReadLogItems-Inner", ex.Message);
                    }
                }

                return processCount;
            }
            catch (Exception ex)
            {
                // A failure of ReadAsync itself ends reading. The count reached so far is still
                // returned, and rows already added stay in the list.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ActivityLogViewerViewModel", "ReadLogItems", ex.Message);
            }

            return processCount;
        }

        /// <summary>
        /// Sets all three flags in one call so the caller decides which tab is active. Nothing here
        /// forces exactly one flag to be true.
        /// </summary>
        internal void ToggleTabItemFlags(bool done, bool failed, bool search)
        {
            IsDoneTab = done;
            IsFailedTab = failed;
            IsSearchTab = search;
        }

        #region properties
        public bool IsDoneTab
        {
            get
            {
                return _isDoneTab;
            }
            set
            {
                _isDoneTab = value;
                OnPropertyChanged("IsDoneTab");
            }
        }

        public bool IsFailedTab
        {
            get
            {
                return _isFailedTab;
            }
            set
            {
                _isFailedTab = value;
                OnPropertyChanged("IsFailedTab");
            }
        }

        public bool IsSearchTab
        {
            get
            {
                return _isSearchTab;
            }
            set
            {
                _isSearchTab = value;
                OnPropertyChanged("IsSearchTab");
            }
        }
        #endregion
    }

    /// <summary>
    /// One log row. Apart from SearchText, its setters raise no change notification, so bindings
    /// see only the values set through the initializer in ReadLogItemsFromReaderAsync.
    /// </summary>
    public class ActivityLogItem : ViewModelBase
    {
        private long _id;

        private string _sourcePath = string.Empty;
        public string SourcePath
        {
            get
            {
                return _sourcePath;
            }
            set
            {
                _sourcePath = value;
            }
        }

        private string _targetPath = string.Empty;
        public string TargetPath
        {
            get
            {
                return _targetPath;
            }
            set
            {
                _targetPath = value;
            }
        }

        private string _version = string.Empty;
        public string Version
        {
            get
            {
                return _version;
            }
            set
            {
                _version = value;
            }
        }

        private long _size;
        public long Size
        {
            get
            {
                return _size;
            }
            set
            {
                _size = value;
            }
        }

        private string _modified = string.Empty;
        public string Modified
        {
            get
            {
                return _modified;
            }
            set
            {
                _modified = value;
            }
        }

        private string _remarks = string.Empty;
        public string Remarks
        {
            get
            {
                return _remarks;
            }
            set
            {
                _remarks = value;
            }
        }

        private string _status = string.Empty;
        public string Status
        {
            get
            {
                return _status;
            }
            set
            {
                _status = value;
            }
        }

        /// <summary>
        /// The only property of the row that notifies, so a binding on it updates when the text
        /// changes after the row is shown.
        /// </summary>
        private string _searchText = string.Empty;
        public string SearchText
        {
            get
            {
                return _searchText;
            }
            set
            {
                _searchText = value;
                OnPropertyChanged("SearchText");
            }
        }

        /// <summary>
        /// A sequence number taken from the reader's counter, not a database key.
        /// </summary>
        public long ID
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }

        public ActivityLogItem()
        {
        }
    }
}
