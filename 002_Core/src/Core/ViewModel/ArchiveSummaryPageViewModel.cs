/*
 * Holds the counters, texts and visibility flags that the archive summary page binds to. Each
 * update raises a change notification, so the page refreshes as the archive job reports progress.
 * Most setters skip the notification when the value is unchanged. Six totals are derived: the
 * library-plus-list sums of containers, items and folders, each for both found and exported
 * figures. A component setter recomputes its total through the total's own setter, which then
 * notifies in turn. ProjectName is filled by App.Commence and EndTaskPanelVisibility by
 * MainWindow's end-task button.
 */
using System.Windows;

namespace Core.ViewModel
{
    public class ArchiveSummaryPageViewModel:ViewModelBase
    {        
        /// <summary>
        /// Backing fields for the found counts. Within this class each one is written only through
        /// its property, so every real change reaches listeners.
        /// </summary>
        private long _totalSitesCount;
        private long _totalTeamsCount;        
        private long _totalTeamsExportedCount;
        private long _totalChannelsCount;
        private long _totalChannelsExportedCount;
        private long _totalMessageCount;
        private long _totalMessageExportedCount;
        /// <summary>
        /// Holds the sum of _totalLibrariesCount and _totalListsCount as recomputed by either
        /// component's setter. A direct write through its property lasts only until the next
        /// component change.
        /// </summary>
        private long _totalListAndLibrariesCount;


        private long _totalLibrariesCount;
        private long _totalLibraryItemsCount;

        /// <summary>
        /// The only boolean in the class; its setter notifies even when the value is unchanged.
        /// </summary>
        private bool _isTeam;

        private long _totalFoldersCount;
        /// <summary>
        /// Derived from library items plus list items, not from folders or files.
        /// </summary>
        private long _totalItemsCount;
        private long _totalFoldersCountForLibrary;
        private long _totalFilesCountForLibrary;
        private long _totalLibraryFileVersions;


        private long _totalListsCount;
        private long _totalListItemsCount;
        private long _totalFoldersCountForList;        
        private long _totalAttachmentFilesCount;
        private long _totalListItemVersionsCount;
        /// <summary>
        /// A raw number; this class applies no unit or formatting to it.
        /// </summary>
        private long _totalSize;
        private long _totalItemsSkipped;
        /// <summary>
        /// Exported counterparts of the found counts above. The library and list ones feed the
        /// three exported totals.
        /// </summary>
        private long _totalSitesExported;
        private long _totalItemsExported;
        private long _totalLibrariesExported;
        private long _totalListAndLibrariesExported;
        private long _totalLibraryItemsExported;
        private long _totalFoldersExported;
        private long _totalFoldersExportedForLibrary;
        private long _totalFilesExportedforLibrary;
        private long _totalLibraryFileVersionsExported;
        private long _totalListsExported;
        private long _totalListItemsExported;
        private long _totalFoldersExportedForList;        
        private long _totalAttachmentFilesExported;
        private long _totalListItemVersionsExported;
        private long _totalSizeExported;

        /// <summary>
        /// Shown before the first update as an hours:minutes:seconds string; the class stores
        /// whatever string it is given and never parses it.
        /// </summary>
        private string _elapsedTime = "00:00:00";
        private string _projectName = string.Empty;
        private long _totalFilesIgnored;
        private long _totalErrors;
        private string _jobStatus = string.Empty;

        /// <summary>
        /// Both panels start collapsed and become visible only when outside code sets them.
        /// </summary>
        private Visibility _errorIndicationVisibility = Visibility.Collapsed;
        private Visibility _endTaskPanelVisibility = Visibility.Collapsed;

        private string _statusText = string.Empty;

        // Archive Summary

        public long TotalSitesCount
        {
            // Standard pattern: compare, store, notify. Writing the same value twice, for example
            // 3 and then 3, raises one notification, not two.
            get { return _totalSitesCount; }
            set
            {
                if ( _totalSitesCount != value)
                {
                    _totalSitesCount = value;
                    // The literal is the name passed to change listeners and must match the
                    // property name exactly, so renaming the property means updating this string
                    // too.
                    RaisePropertyChanged("TotalSitesCount");
                }
            }
        }
        /// <summary>
        /// Team and channel counts have no derived total; each one stands alone.
        /// </summary>
        public long TotalTeamsCount
        {
            get { return _totalTeamsCount; }
            set
            {
                if ( _totalTeamsCount != value)
                {
                    _totalTeamsCount = value;
                    RaisePropertyChanged("TotalTeamsCount");
                }
            }
        }
        public long TotalTeamsExportedCount
        {
            get { return _totalTeamsExportedCount; }
            set
            {
                if ( _totalTeamsExportedCount != value)
                {
                    _totalTeamsExportedCount = value;
                    RaisePropertyChanged("TotalTeamsExportedCount");
                }
            }
        }
        public long TotalChannelsCount
        {
            get { return _totalChannelsCount; }
            set
            {
                if ( _totalChannelsCount != value)
                {
                    _totalChannelsCount = value;
                    RaisePropertyChanged("TotalChannelsCount");
                }
            }
        }
        public long TotalChannelsExportedCount
        {
            get { return _totalChannelsExportedCount; }
            set
            {
                if ( _totalChannelsExportedCount != value)
                {
                    _totalChannelsExportedCount = value;
                    RaisePropertyChanged("TotalChannelsExportedCount");
                }
            }
        }
        /// <summary>
        /// Message counts follow the same pattern and are not folded into TotalItemsCount.
        /// </summary>
        public long TotalMessageCount
        {
            get { return _totalMessageCount; }
            set
            {
                if (_totalMessageCount != value)
                {
                    _totalMessageCount = value;
                    RaisePropertyChanged("TotalMessageCount");
                }
            }
        }
        public long TotalMessageExportedCount
        {
            get { return _totalMessageExportedCount; }
            set
            {
                if (_totalMessageExportedCount != value)
                {
                    _totalMessageExportedCount = value;
                    RaisePropertyChanged("TotalMessageExportedCount");
                }
            }
        }

        /// <summary>
        /// The setter is public but is also called by TotalLibrariesCount and TotalListsCount. A
        /// recomputed sum equal to the stored one causes no extra notification.
        /// </summary>
        public long TotalListAndLibrariesCount
        {
            get { return _totalListAndLibrariesCount; }
            set
            {
                if (_totalListAndLibrariesCount != value)
                {
                    _totalListAndLibrariesCount = value;
                    RaisePropertyChanged("TotalListAndLibrariesCount");
                }
            }
        }

        public long TotalLibrariesCount
        {
            get { return _totalLibrariesCount; }
            set
            {
                if ( _totalLibrariesCount != value)
                {
                    _totalLibrariesCount = value;
                    RaisePropertyChanged("TotalLibrariesCount");
                    // Recomputed after this property's own notification, so listeners see
                    // TotalLibrariesCount change first and then the total. Example: libraries 3
                    // and lists 2 give 5; setting libraries to 4 gives 6.
                    TotalListAndLibrariesCount = _totalLibrariesCount + _totalListsCount;
                }
            }
        }
        
        public long TotalLibraryItemsCount
        {
            get { return _totalLibraryItemsCount; }
            set
            {
                if ( _totalLibraryItemsCount != value)
                {
                    _totalLibraryItemsCount = value;
                    RaisePropertyChanged("TotalLibraryItemsCount");
                    // Reads the fields rather than the getters; both hold the same values.
                    // Example: library items 10 and list items 7 give 17.
                    TotalItemsCount = _totalLibraryItemsCount + _totalListItemsCount;
                }
            }
        }

        public bool IsTeam
        {
            get { return _isTeam; }
            set
            {
                // No equality check, so assigning the value it already has still notifies.
                _isTeam = value;
                RaisePropertyChanged("IsTeam");
            }
        }
        /// <summary>
        /// Holds the folder sum pushed from TotalFoldersCountForLibrary and
        /// TotalFoldersCountForList.
        /// </summary>
        public long TotalFoldersCount
        {
            get { return _totalFoldersCount; }
            set
            {
                if ( _totalFoldersCount != value)
                {
                    _totalFoldersCount = value;
                    RaisePropertyChanged("TotalFoldersCount");
                }
            }
        }

        /// <summary>
        /// Written by both item component setters. A value set directly is overwritten the next
        /// time either component changes.
        /// </summary>
        public long TotalItemsCount
        {
            get { return _totalItemsCount; }
            set
            {
                if ( _totalItemsCount != value)
                {
                    _totalItemsCount = value;
                    RaisePropertyChanged("TotalItemsCount");
                }
            }
        }

        public long TotalFoldersCountForLibrary
        {
            get { return _totalFoldersCountForLibrary; }
            set
            {
                if ( _totalFoldersCountForLibrary != value)
                {
                    _totalFoldersCountForLibrary = value;
                    RaisePropertyChanged("TotalFoldersCountForLibrary");
                    // Example: library folders 4 and list folders 0 give 4. If list folders later
                    // become 2, TotalFoldersCountForList recomputes the total as 6.
                    TotalFoldersCount = _totalFoldersCountForLibrary + _totalFoldersCountForList;
                }
            }
        }
        /// <summary>
        /// Library file and version counts are not summed into any total here.
        /// </summary>
        public long TotalFilesCountForLibrary
        {
            get { return _totalFilesCountForLibrary; }
            set
            {
                if ( _totalFilesCountForLibrary != value)
                {
                    _totalFilesCountForLibrary = value;
                    RaisePropertyChanged("TotalFilesCountForLibrary");
                }
            }
        }
        public long TotalLibraryFileVersions
        {
            get { return _totalLibraryFileVersions; }
            set
            {
                if ( _totalLibraryFileVersions != value)
                {
                    _totalLibraryFileVersions = value;
                    RaisePropertyChanged("TotalLibraryFileVersions");
                }
            }
        }
        public long TotalListsCount
        {
            get { return _totalListsCount; }
            set
            {
                if ( _totalListsCount != value)
                {
                    _totalListsCount = value;
                    RaisePropertyChanged("TotalListsCount");
                    // Same sum as in TotalLibrariesCount, so the total is right whichever
                    // component is set first: lists 2 and then libraries 3 also ends at 5.
                    TotalListAndLibrariesCount = _totalLibrariesCount + _totalListsCount;
                }
            }
        }
        public long TotalListItemsCount
        {
            get { return _totalListItemsCount; }
            set
            {
                if ( _totalListItemsCount != value)
                {
                    _totalListItemsCount = value;
                    RaisePropertyChanged("TotalListItemsCount");
                    // Mirrors the item sum in TotalLibraryItemsCount, so either component change
                    // keeps TotalItemsCount current.
                    TotalItemsCount = _totalLibraryItemsCount + _totalListItemsCount;
                }
            }
        }

        public long TotalFoldersCountForList
        {
            get { return _totalFoldersCountForList; }
            set
            {
                if ( _totalFoldersCountForList != value)
                {
                    _totalFoldersCountForList = value;
                    RaisePropertyChanged("TotalFoldersCountForList");
                    // Mirrors the folder sum in TotalFoldersCountForLibrary.
                    TotalFoldersCount = _totalFoldersCountForLibrary + _totalFoldersCountForList;
                }
            }
        }


        /// <summary>
        /// Attachment and list item version counts are standalone and feed no total.
        /// </summary>
        public long TotalAttachmentFilesCount
        {
            get { return _totalAttachmentFilesCount; }
            set
            {
                if ( _totalAttachmentFilesCount != value)
                {
                    _totalAttachmentFilesCount = value;
                    RaisePropertyChanged("TotalAttachmentFilesCount");
                }
            }
        }
        public long TotalListItemVersionsCount
        {
            get { return _totalListItemVersionsCount; }
            set
            {
                if ( _totalListItemVersionsCount != value)
                {
                    _totalListItemVersionsCount = value;
                    RaisePropertyChanged("TotalListItemVersionsCount");
                }
            }
        }
        /// <summary>
        /// Stored and compared as a long; any display formatting happens outside this class.
        /// </summary>
        public long TotalSize
        {
            get { return _totalSize; }
            set
            {
                if (_totalSize != value)
                {
                    _totalSize = value;
                    RaisePropertyChanged("TotalSize");
                }
            }
        }

        /// <summary>
        /// Strings compare by value, so setting an equal but separate string instance raises
        /// nothing.
        /// </summary>
        public string ElapsedTime
        {
            get { return _elapsedTime; }
            set
            {
                if ( _elapsedTime != value)
                {
                    _elapsedTime = value;
                    RaisePropertyChanged("ElapsedTime");
                }
            }
        }

        public long TotalItemsSkipped
        {
            get { return _totalItemsSkipped; }
            set
            {
                if ( _totalItemsSkipped != value)
                {
                    _totalItemsSkipped = value;
                    RaisePropertyChanged("TotalItemsSkipped");
                }
            }
        }

        /// <summary>
        /// The exported figures below mirror the found ones above and use the same derived-total
        /// wiring.
        /// </summary>
        public long TotalSitesExported
        {
            get { return _totalSitesExported; }
            set
            {
                if ( _totalSitesExported != value)
                {
                    _totalSitesExported = value;
                    RaisePropertyChanged("TotalSitesExported");
                }
            }
        }
       
        public long TotalItemsExported
        {
            get { return _totalItemsExported; }
            set
            {
                if ( _totalItemsExported != value)
                {
                    _totalItemsExported = value;
                    RaisePropertyChanged("TotalItemsExported");
                }
            }
        }

        public long TotalLibrariesExported
        {
            get { return _totalLibrariesExported; }
            set
            {
                if ( _totalLibrariesExported != value)
                {
                    _totalLibrariesExported = value;
                    RaisePropertyChanged("TotalLibrariesExported");
                    // Example: libraries exported 2 and lists exported 5 give 7, whatever order
                    // the two are reported in.
                    TotalListAndLibrariesExported = _totalLibrariesExported + _totalListsExported;
                }
            }
        }
        /// <summary>
        /// In this class it is written only by the two exported container setters; a direct
        /// caller's value lasts until either of them changes.
        /// </summary>
        public long TotalListAndLibrariesExported
        {
            get { return _totalListAndLibrariesExported; }
            set
            {
                if (_totalListAndLibrariesExported != value)
                {
                    _totalListAndLibrariesExported = value;
                    RaisePropertyChanged("TotalListAndLibrariesExported");
                }
            }
        }
        public long TotalLibraryItemsExported
        {
            get { return _totalLibraryItemsExported; }
            set
            {
                if ( _totalLibraryItemsExported != value)
                {
                    _totalLibraryItemsExported = value;
                    RaisePropertyChanged("TotalLibraryItemsExported");
                    // Recomputed on every change of either exported item count, so a partial
                    // update of one side still refreshes the total.
                    TotalItemsExported = _totalLibraryItemsExported + _totalListItemsExported;
                }
            }
        }
        /// <summary>
        /// Derived from the library and list exported folder counts.
        /// </summary>
        public long TotalFoldersExported
        {
            get { return _totalFoldersExported; }
            set
            {
                if ( _totalFoldersExported != value)
                {
                    _totalFoldersExported = value;
                    RaisePropertyChanged("TotalFoldersExported");
                }
            }
        }
        public long TotalFoldersExportedForLibrary
        {
            get { return _totalFoldersExportedForLibrary; }
            set
            {
                if ( _totalFoldersExportedForLibrary != value)
                {
                    _totalFoldersExportedForLibrary = value;
                    RaisePropertyChanged("TotalFoldersExportedForLibrary");
                    // The exported folder sum; TotalFoldersExportedForList performs the same
                    // recomputation.
                    TotalFoldersExported = _totalFoldersExportedForLibrary + _totalFoldersExportedForList;
                }
            }
        }
        /// <summary>
        /// The lowercase "for" is part of both the property name and the notification string, so
        /// bindings must use it exactly as written.
        /// </summary>
        public long TotalFilesExportedforLibrary
        {
            get { return _totalFilesExportedforLibrary; }
            set
            {
                if ( _totalFilesExportedforLibrary != value)
                {
                    _totalFilesExportedforLibrary = value;
                    RaisePropertyChanged("TotalFilesExportedforLibrary");
                }
            }
        }
        public long TotalLibraryFileVersionsExported
        {
            get { return _totalLibraryFileVersionsExported; }
            set
            {
                if ( _totalLibraryFileVersionsExported != value)
                {
                    _totalLibraryFileVersionsExported = value;
                    RaisePropertyChanged("TotalLibraryFileVersionsExported");
                }
            }
        }
        public long TotalListsExported
        {
            get { return _totalListsExported; }
            set
            {
                if ( _totalListsExported != value)
                {
                    _totalListsExported = value;
                    RaisePropertyChanged("TotalListsExported");
                    TotalListAndLibrariesExported = _totalLibrariesExported + _totalListsExported;
                }
            }
        }
        public long TotalListItemsExported
        {
            get { return _totalListItemsExported; }
            set
            {
                if ( _totalListItemsExported != value)
                {
                    _totalListItemsExported = value;
                    RaisePropertyChanged("TotalListItemsExported");
                    // Mirrors the exported item sum in TotalLibraryItemsExported.
                    TotalItemsExported = _totalLibraryItemsExported + _totalListItemsExported;
                }
            }
        }
        public long TotalFoldersExportedForList
        {
            get { return _totalFoldersExportedForList; }
            set
            {
                if ( _totalFoldersExportedForList != value)
                {
                    _totalFoldersExportedForList = value;
                    RaisePropertyChanged("TotalFoldersExportedForList");
                    // Mirrors the exported folder sum in TotalFoldersExportedForLibrary.
                    TotalFoldersExported = _totalFoldersExportedForLibrary + _totalFoldersExportedForList;
                }
            }
        }
        public long TotalAttachmentFilesExported
        {
            get { return _totalAttachmentFilesExported; }
            set
            {
                if ( _totalAttachmentFilesExported != value)
                {
                    _totalAttachmentFilesExported = value;
                    RaisePropertyChanged("TotalAttachmentFilesExported");
                }
            }
        }
        public long TotalListItemVersionsExported
        {
            get { return _totalListItemVersionsExported; }
            set
            {
                if ( _totalListItemVersionsExported != value)
                {
                    _totalListItemVersionsExported = value;
                    RaisePropertyChanged("TotalListItemVersionsExported");
                }
            }
        }
        /// <summary>
        /// Exported size stays a raw long, like TotalSize.
        /// </summary>
        public long TotalSizeExported
        {
            get { return _totalSizeExported; }
            set
            {
                if (_totalSizeExported != value)
                {
                    _totalSizeExported = value;
                    RaisePropertyChanged("TotalSizeExported");
                }
            }
        }

        /// <summary>
        /// Set by App.Commence from the loaded project settings' Name before the archive handler
        /// starts.
        /// </summary>
        public string ProjectName
        {
            get { return _projectName; }
            set
            {
                if (_projectName != value)
                {
                    _projectName = value;
                    RaisePropertyChanged("ProjectName");
                }
            }
        }

        /// <summary>
        /// Free text; the class places no limit on its values.
        /// </summary>
        public string JobStatus
        {
            get { return _jobStatus; }
            set
            {
                if ( _jobStatus != value)
                {
                    _jobStatus = value;
                    RaisePropertyChanged("JobStatus");
                }
            }
        }

        /// <summary>
        /// Starts Collapsed and is bound as a Visibility value. It is not linked to TotalErrors.
        /// </summary>
        public Visibility ErrorIndicationVisibility
        {
            get { return _errorIndicationVisibility; }
            set
            {
                if ( _errorIndicationVisibility != value)
                {
                    _errorIndicationVisibility = value;
                    RaisePropertyChanged("ErrorIndicationVisibility");
                }
            }
        }

        /// <summary>
        /// MainWindow's end-task button sets this to Visible; nothing in this class sets it back.
        /// </summary>
        public Visibility EndTaskPanelVisibility
        {
            get { return _endTaskPanelVisibility; }
            set
            {
                if (_endTaskPanelVisibility != value)
                {
                    _endTaskPanelVisibility = value;
                    RaisePropertyChanged("EndTaskPanelVisibility");
                }
            }
        }

        public long TotalFilesIgnored
        {
            get { return _totalFilesIgnored; }
            set
            {
                if ( _totalFilesIgnored != value)
                {
                    _totalFilesIgnored = value;
                    RaisePropertyChanged("TotalFilesIgnored");
                }
            }
        }

        /// <summary>
        /// A standalone counter. ErrorIndicationVisibility must be updated separately, because this
        /// setter does not touch it.
        /// </summary>
        public long TotalErrors
        {
            get { return _totalErrors; }
            set
            {
                if ( _totalErrors != value)
                {
                    _totalErrors = value;
                    RaisePropertyChanged("TotalErrors");
                }
            }
        }

        public string StatusText
        {
            get { return _statusText; }
            set
            {
                // Like IsTeam, notifies on every assignment, so rewriting the same status text
                // still refreshes bindings.
                _statusText = value;
                RaisePropertyChanged("StatusText");
            }
        }
    }
}
