/*
 * Holds the figures a restore summary page binds to: count totals beside matching restored totals,
 * plus project name, job status, elapsed time, error counts and panel visibility. Each setter
 * stores the value and raises PropertyChanged only when it changed, except StatusText, which
 * raises on every assignment. Some part setters also recompute a combined total: lists plus
 * libraries, library items plus list items, and library folders plus list folders, on both the
 * count and restored sides. Setting a part therefore raises its own event first and then, if the
 * sum moved, the event for the combined property.
 */
using System.Windows;

namespace Core.ViewModel
{
    /// <summary>
    /// Property names are passed as string literals, so renaming a property means changing its
    /// string too, or bindings stop updating.
    /// </summary>
    public class RestoreSummaryPageViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts at zero; because of the inequality check, assigning the same count again sends no
        /// notification.
        /// </summary>
        long _TotalSitesCount = 0;
        public long TotalSitesCount
        {
            get { return _TotalSitesCount; }
            set
            {
                if (_TotalSitesCount != value)
                {
                    _TotalSitesCount = value;
                    RaisePropertyChanged("TotalSitesCount");
                }
            }
        }

        /// <summary>
        /// Kept in step by the TotalLibrariesCount and TotalListsCount setters. It can also be set
        /// directly, but the next change to either part overwrites it with their sum.
        /// </summary>
        long _TotalListAndLibrariesCount = 0;
        public long TotalListAndLibrariesCount
        {
            get { return _TotalListAndLibrariesCount; }
            set
            {
                if (_TotalListAndLibrariesCount != value)
                {
                    _TotalListAndLibrariesCount = value;
                    RaisePropertyChanged("TotalListAndLibrariesCount");
                }
            }
        }

        long _TotalLibrariesCount = 0;
        public long TotalLibrariesCount
        {
            get { return _TotalLibrariesCount; }
            set
            {
                if (_TotalLibrariesCount != value)
                {
                    _TotalLibrariesCount = value;
                    RaisePropertyChanged("TotalLibrariesCount");
                    // Example: libraries set to 3 while lists is 2 gives 5. The sum goes through
                    // the property, so its own change check and event apply.
                    TotalListAndLibrariesCount = _TotalLibrariesCount + _TotalListsCount;
                }
            }
        }

        /// <summary>
        /// Feeds TotalItemsCount together with TotalListItemsCount.
        /// </summary>
        long _TotalLibraryItemsCount = 0;
        public long TotalLibraryItemsCount
        {
            get { return _TotalLibraryItemsCount; }
            set
            {
                if (_TotalLibraryItemsCount != value)
                {
                    _TotalLibraryItemsCount = value;
                    RaisePropertyChanged("TotalLibraryItemsCount");
                    // Reads this property back rather than the field; both hold the value just
                    // stored. Example: 10 library items and 4 list items give TotalItemsCount 14.
                    TotalItemsCount = TotalLibraryItemsCount + _TotalListItemsCount;
                }
            }
        }

        /// <summary>
        /// Derived folder total, overwritten whenever either the per-library or the per-list folder
        /// count changes.
        /// </summary>
        long _TotalFoldersCount = 0;
        public long TotalFoldersCount
        {
            get { return _TotalFoldersCount; }
            set
            {
                if (_TotalFoldersCount != value)
                {
                    _TotalFoldersCount = value;
                    RaisePropertyChanged("TotalFoldersCount");
                }
            }
        }

        /// <summary>
        /// Sum of library and list items; if a recomputed sum equals the current value, no event is
        /// raised for it.
        /// </summary>
        long _TotalItemsCount = 0;
        public long TotalItemsCount
        {
            get { return _TotalItemsCount; }
            set
            {
                if (_TotalItemsCount != value)
                {
                    _TotalItemsCount = value;
                    RaisePropertyChanged("TotalItemsCount");
                }
            }
        }

        long _TotalFoldersCountForLibrary = 0;
        public long TotalFoldersCountForLibrary
        {
            get { return _TotalFoldersCountForLibrary; }
            set
            {
                if (_TotalFoldersCountForLibrary != value)
                {
                    _TotalFoldersCountForLibrary = value;
                    RaisePropertyChanged("TotalFoldersCountForLibrary");
                    // Example: 6 folders for libraries and 1 for lists make TotalFoldersCount 7.
                    TotalFoldersCount = _TotalFoldersCountForLibrary + _TotalFoldersCountForList;
                }
            }
        }

        /// <summary>
        /// Stands alone: unlike the folder and item counts, library files and library file versions
        /// feed no combined total.
        /// </summary>
        long _TotalFilesCountForLibrary = 0;
        public long TotalFilesCountForLibrary
        {
            get { return _TotalFilesCountForLibrary; }
            set
            {
                if (_TotalFilesCountForLibrary != value)
                {
                    _TotalFilesCountForLibrary = value;
                    RaisePropertyChanged("TotalFilesCountForLibrary");
                }
            }
        }

        /// <summary>
        /// Independent counter; no other member of this class reads it.
        /// </summary>
        long _TotalLibraryFileVersions = 0;
        public long TotalLibraryFileVersions
        {
            get { return _TotalLibraryFileVersions; }
            set
            {
                if (_TotalLibraryFileVersions != value)
                {
                    _TotalLibraryFileVersions = value;
                    RaisePropertyChanged("TotalLibraryFileVersions");
                }
            }
        }

        /// <summary>
        /// Second part of TotalListAndLibrariesCount.
        /// </summary>
        long _TotalListsCount = 0;
        public long TotalListsCount
        {
            get { return _TotalListsCount; }
            set
            {
                if (_TotalListsCount != value)
                {
                    _TotalListsCount = value;
                    RaisePropertyChanged("TotalListsCount");
                    // Uses the fields of both parts, so the result is the same whichever part was
                    // assigned last. Example: lists 2, then libraries 3, also gives 5.
                    TotalListAndLibrariesCount = _TotalLibrariesCount + _TotalListsCount;
                }
            }
        }

        /// <summary>
        /// Second part of TotalItemsCount.
        /// </summary>
        long _TotalListItemsCount = 0;
        public long TotalListItemsCount
        {
            get { return _TotalListItemsCount; }
            set
            {
                if (_TotalListItemsCount != value)
                {
                    _TotalListItemsCount = value;
                    RaisePropertyChanged("TotalListItemsCount");
                    // Example: with 10 library items, list items moving from 4 to 0 drops
                    // TotalItemsCount from 14 to 10.
                    TotalItemsCount = TotalLibraryItemsCount + _TotalListItemsCount;
                }
            }
        }

        /// <summary>
        /// Second part of TotalFoldersCount.
        /// </summary>
        long _TotalFoldersCountForList = 0;
        public long TotalFoldersCountForList
        {
            get { return _TotalFoldersCountForList; }
            set
            {
                if (_TotalFoldersCountForList != value)
                {
                    _TotalFoldersCountForList = value;
                    RaisePropertyChanged("TotalFoldersCountForList");
                    TotalFoldersCount = _TotalFoldersCountForLibrary + _TotalFoldersCountForList;
                }
            }
        }

        /// <summary>
        /// Attachment files and list item versions are independent counts and feed no combined
        /// total.
        /// </summary>
        long _TotalAttachmentFilesCount = 0;
        public long TotalAttachmentFilesCount
        {
            get { return _TotalAttachmentFilesCount; }
            set
            {
                if (_TotalAttachmentFilesCount != value)
                {
                    _TotalAttachmentFilesCount = value;
                    RaisePropertyChanged("TotalAttachmentFilesCount");
                }
            }
        }

        long _TotalListItemVersionsCount = 0;
        public long TotalListItemVersionsCount
        {
            get { return _TotalListItemVersionsCount; }
            set
            {
                if (_TotalListItemVersionsCount != value)
                {
                    _TotalListItemVersionsCount = value;
                    RaisePropertyChanged("TotalListItemVersionsCount");
                }
            }
        }

        /// <summary>
        /// Plain long with the same change check; this class does no conversion or formatting of
        /// it.
        /// </summary>
        long _TotalSize = 0;
        public long TotalSize
        {
            get { return _TotalSize; }
            set
            {
                if (_TotalSize != value)
                {
                    _TotalSize = value;
                    RaisePropertyChanged("TotalSize");
                }
            }
        }

        /// <summary>
        /// Starts as a zero-time string that callers replace with their own formatted text. String
        /// != compares contents, so setting equal text raises nothing.
        /// </summary>
        private string _ElapsedTime = "00:00:00";
        public string ElapsedTime
        {
            get { return _ElapsedTime; }
            set
            {
                if (_ElapsedTime != value)
                {
                    _ElapsedTime = value;
                    RaisePropertyChanged("ElapsedTime");
                }
            }
        }

        /// <summary>
        /// Independent counter.
        /// </summary>
        long _TotalItemsSkipped = 0;
        public long TotalItemsSkipped
        {
            get { return _TotalItemsSkipped; }
            set
            {
                if (_TotalItemsSkipped != value)
                {
                    _TotalItemsSkipped = value;
                    RaisePropertyChanged("TotalItemsSkipped");
                }
            }
        }

        /// <summary>
        /// The restored-side fields prefixed with f have no initializer and start at the default
        /// zero, matching the explicit zeros on the count side.
        /// </summary>
        long fTotalSitesRestored;
        public long TotalSitesRestored
        {
            get { return fTotalSitesRestored; }
            set
            {
                if (fTotalSitesRestored != value)
                {
                    fTotalSitesRestored = value;
                    RaisePropertyChanged("TotalSitesRestored");
                }
            }
        }

        /// <summary>
        /// Combined restored items, recomputed by the TotalLibraryItemsRestored and
        /// TotalListItemsRestored setters.
        /// </summary>
        long fTotalItemsRestored;
        public long TotalItemsRestored
        {
            get { return fTotalItemsRestored; }
            set
            {
                if (fTotalItemsRestored != value)
                {
                    fTotalItemsRestored = value;
                    RaisePropertyChanged("TotalItemsRestored");
                }
            }
        }

        long fTotalLibrariesRestored;
        public long TotalLibrariesRestored
        {
            get { return fTotalLibrariesRestored; }
            set
            {
                if (fTotalLibrariesRestored != value)
                {
                    fTotalLibrariesRestored = value;
                    RaisePropertyChanged("TotalLibrariesRestored");
                    // Combines an f-prefixed field with an underscore field; both hold the stored
                    // values of the two parts. Example: 2 libraries and 5 lists restored give 7.
                    TotalListAndLibrariesRestored = fTotalLibrariesRestored + _TotalListsRestored;
                }
            }
        }

        /// <summary>
        /// Restored counterpart of TotalListAndLibrariesCount, fed by the library and list restored
        /// setters.
        /// </summary>
        long _TotalListAndLibrariesRestored;
        public long TotalListAndLibrariesRestored
        {
            get { return _TotalListAndLibrariesRestored; }
            set
            {
                if (_TotalListAndLibrariesRestored != value)
                {
                    _TotalListAndLibrariesRestored = value;
                    RaisePropertyChanged("TotalListAndLibrariesRestored");
                }
            }
        }

        long fTotalLibraryItemsRestored;
        public long TotalLibraryItemsRestored
        {
            get { return fTotalLibraryItemsRestored; }
            set
            {
                if (fTotalLibraryItemsRestored != value)
                {
                    fTotalLibraryItemsRestored = value;
                    RaisePropertyChanged("TotalLibraryItemsRestored");
                    // Example: 12 library items and 3 list items restored give TotalItemsRestored
                    // 15.
                    TotalItemsRestored = fTotalLibraryItemsRestored + _TotalListItemsRestored;
                }
            }
        }

        /// <summary>
        /// Derived restored folder total, fed by the TotalFoldersRestoredForLibrary and
        /// TotalFoldersRestoredForList setters.
        /// </summary>
        long fTotalFoldersRestored;
        public long TotalFoldersRestored
        {
            get { return fTotalFoldersRestored; }
            set
            {
                if (fTotalFoldersRestored != value)
                {
                    fTotalFoldersRestored = value;
                    RaisePropertyChanged("TotalFoldersRestored");
                }
            }
        }

        long fTotalFoldersRestoredForLibrary;
        public long TotalFoldersRestoredForLibrary
        {
            get { return fTotalFoldersRestoredForLibrary; }
            set
            {
                if (fTotalFoldersRestoredForLibrary != value)
                {
                    fTotalFoldersRestoredForLibrary = value;
                    RaisePropertyChanged("TotalFoldersRestoredForLibrary");
                    // Example: 4 library folders and 0 list folders restored give 4. If that
                    // equals the current total, no event fires for TotalFoldersRestored.
                    TotalFoldersRestored = fTotalFoldersRestoredForLibrary + _TotalFoldersRestoredForList;
                }
            }
        }

        /// <summary>
        /// The name uses a lowercase "for", and the raised string matches it, so bindings must use
        /// the same spelling.
        /// </summary>
        long fTotalFilesRestoredforLibrary;
        public long TotalFilesRestoredforLibrary
        {
            get { return fTotalFilesRestoredforLibrary; }
            set
            {
                if (fTotalFilesRestoredforLibrary != value)
                {
                    fTotalFilesRestoredforLibrary = value;
                    RaisePropertyChanged("TotalFilesRestoredforLibrary");
                }
            }
        }

        /// <summary>
        /// Independent counter; feeds no combined total.
        /// </summary>
        long fTotalLibraryFileVersionsRestored;
        public long TotalLibraryFileVersionsRestored
        {
            get { return fTotalLibraryFileVersionsRestored; }
            set
            {
                if (fTotalLibraryFileVersionsRestored != value)
                {
                    fTotalLibraryFileVersionsRestored = value;
                    RaisePropertyChanged("TotalLibraryFileVersionsRestored");
                }
            }
        }

        long _TotalListsRestored;
        public long TotalListsRestored
        {
            get { return _TotalListsRestored; }
            set
            {
                if (_TotalListsRestored != value)
                {
                    _TotalListsRestored = value;
                    RaisePropertyChanged("TotalListsRestored");
                    // Same sum as in the TotalLibrariesRestored setter, so the combined value is
                    // right regardless of update order.
                    TotalListAndLibrariesRestored = fTotalLibrariesRestored + _TotalListsRestored;
                }
            }
        }

        long _TotalListItemsRestored;
        public long TotalListItemsRestored
        {
            get { return _TotalListItemsRestored; }
            set
            {
                if (_TotalListItemsRestored != value)
                {
                    _TotalListItemsRestored = value;
                    RaisePropertyChanged("TotalListItemsRestored");
                    // Same sum as in the TotalLibraryItemsRestored setter.
                    TotalItemsRestored = fTotalLibraryItemsRestored + _TotalListItemsRestored;
                }
            }
        }

        long _TotalFoldersRestoredForList;
        public long TotalFoldersRestoredForList
        {
            get { return _TotalFoldersRestoredForList; }
            set
            {
                if (_TotalFoldersRestoredForList != value)
                {
                    _TotalFoldersRestoredForList = value;
                    RaisePropertyChanged("TotalFoldersRestoredForList");
                    // Same sum as in the TotalFoldersRestoredForLibrary setter.
                    TotalFoldersRestored = fTotalFoldersRestoredForLibrary + _TotalFoldersRestoredForList;
                }
            }
        }

        /// <summary>
        /// Restored attachment files and restored list item versions are independent counters.
        /// </summary>
        long _TotalAttachmentFilesRestored;
        public long TotalAttachmentFilesRestored
        {
            get { return _TotalAttachmentFilesRestored; }
            set
            {
                if (_TotalAttachmentFilesRestored != value)
                {
                    _TotalAttachmentFilesRestored = value;
                    RaisePropertyChanged("TotalAttachmentFilesRestored");
                }
            }
        }

        long _TotalListItemVersionsRestored;
        public long TotalListItemVersionsRestored
        {
            get { return _TotalListItemVersionsRestored; }
            set
            {
                if (_TotalListItemVersionsRestored != value)
                {
                    _TotalListItemVersionsRestored = value;
                    RaisePropertyChanged("TotalListItemVersionsRestored");
                }
            }
        }

        /// <summary>
        /// Restored counterpart of TotalSize; feeds no combined total.
        /// </summary>
        long fTotalSizeRestored;
        public long TotalSizeRestored
        {
            get { return fTotalSizeRestored; }
            set
            {
                if (fTotalSizeRestored != value)
                {
                    fTotalSizeRestored = value;
                    RaisePropertyChanged("TotalSizeRestored");
                }
            }
        }

        /// <summary>
        /// Starts as an empty string rather than null, so a later assignment of null counts as a
        /// change and raises the event.
        /// </summary>
        string _ProjectName = string.Empty;
        public string ProjectName
        {
            get { return _ProjectName; }
            set
            {
                if (_ProjectName != value)
                {
                    _ProjectName = value;
                    RaisePropertyChanged("ProjectName");
                }
            }
        }

        /// <summary>
        /// Free text; this class neither interprets nor checks the status.
        /// </summary>
        string _JobStatus = string.Empty;
        public string JobStatus
        {
            get { return _JobStatus; }
            set
            {
                if (_JobStatus != value)
                {
                    _JobStatus = value;
                    RaisePropertyChanged("JobStatus");
                }
            }
        }

        /// <summary>
        /// Starts Collapsed, so the indicator stays hidden until a caller sets another value. Using
        /// System.Windows.Visibility ties this class to WPF.
        /// </summary>
        Visibility _ErrorIndicationVisibility = Visibility.Collapsed;
        public Visibility ErrorIndicationVisibility
        {
            get { return _ErrorIndicationVisibility; }
            set
            {
                if (_ErrorIndicationVisibility != value)
                {
                    _ErrorIndicationVisibility = value;
                    RaisePropertyChanged("ErrorIndicationVisibility");
                }
            }
        }

        long _TotalFilesIgnored = 0;
        public long TotalFilesIgnored
        {
            get { return _TotalFilesIgnored; }
            set
            {
                if (_TotalFilesIgnored != value)
                {
                    _TotalFilesIgnored = value;
                    RaisePropertyChanged("TotalFilesIgnored");
                }
            }
        }

        /// <summary>
        /// Only a count; changing it does not touch ErrorIndicationVisibility, which callers set on
        /// their own.
        /// </summary>
        long _TotalErrors = 0;
        public long TotalErrors
        {
            get { return _TotalErrors; }
            set
            {
                if (_TotalErrors != value)
                {
                    _TotalErrors = value;
                    RaisePropertyChanged("TotalErrors");
                }
            }
        }

        /// <summary>
        /// Also starts Collapsed until a caller changes it.
        /// </summary>
        Visibility _EndTaskPanelVisibility = Visibility.Collapsed;
        public Visibility EndTaskPanelVisibility
        {
            get { return _EndTaskPanelVisibility; }
            set
            {
                if (_EndTaskPanelVisibility != value)
                {
                    _EndTaskPanelVisibility = value;
                    RaisePropertyChanged("EndTaskPanelVisibility");
                }
            }
        }

        string _StatusText = string.Empty;
        public string StatusText
        {
            get { return _StatusText; }
            set
            {
                // No change check here: every assignment raises PropertyChanged, even one with the
                // same text.
                _StatusText = value;
                RaisePropertyChanged("StatusText");
            }
        }
    }
}
