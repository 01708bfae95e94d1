/*
 * Represents one row in the archive browser: a file, folder, archived site or list, team, channel,
 * repository or snapshot. Every constructor chains to the base one, which works from the cached
 * file system entry. It takes Repo and Snap from the owning list's explorer view model, sets name,
 * path, size and type, and prepares thread-synchronized reply and attachment collections. The
 * other constructors override name, type, icon and extension in two cases: when a folder name
 * matches the given site, list, team or channel, or when the row stands for a repository or
 * snapshot. Snapshot rows fill their statistics text from a background task.
 */
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Archive.Teams;
using Core.FileSystem;
using Core.ViewModel;
using Pelvera.SharePoint.Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows.Data;

namespace Manager.ViewModel
{
    public class ArchiveListViewItemModel : ViewModelBase
    {
        private string imagePathField = string.Empty;
        private string nameField;
        private string absolutePathField;
        private string listItemPath;
        private string extensionField = string.Empty;
        private long lengthField;
        private string sizeInKBField = string.Empty;
        private ArchiveListViewItemType itemTypeField;
        private string statsTextField = string.Empty;
        private DateTime archivedField;
        private ObservableCollection<TeamReplyMessageItemModel> replyMessages;
        private ObservableCollection<ChannelAttachmentItemModel> attachments;
        private ArchiveListViewModel masterListViewModel;
        private bool showProgressBarField;
        private bool showReplyMessageField;
        private bool showAttachmentsField;
        private bool isLockedField;
        /// <summary>
        /// These two locks are registered with WPF for ReplyMessages and Attachments. Code that
        /// changes either collection off the UI thread must hold the matching lock.
        /// </summary>
        private object _lockReplyMsgCollection = new object();
        private object _lockAttachmentsCollection = new object();
        private ObservableCollection<string> propertyCollection = new ObservableCollection<string>();
        private string fromField = string.Empty;
        private string contentField = string.Empty;
        private string timeStampField = string.Empty;
        private FileSystemInfoCache fileSystemObjectField;
        private ArchiveRepository repoField;
        private ArchiveSnap snapField;
        private ArchiveWebCache archiveWebField;
        private ArchiveListCache archiveListField;
        private ArchiveTeamCache archiveTeamField;
        private ArchiveChannelCache archiveChannelField;
        private bool tripleDotVisibilityField;

        private int filterSelectedIndexField = -1;

        /// <summary>
        /// Base constructor used by every other constructor. masterListViewModel is dereferenced
        /// immediately, so it cannot be null.
        /// </summary>
        public ArchiveListViewItemModel(ArchiveListViewModel masterListViewModel, FileSystemInfoCache cache)
        {
            this.masterListViewModel = masterListViewModel;
            // Must be assigned before Name, because the Name setter calls GetTitleValue on this
            // object.
            fileSystemObjectField = cache;
            // Repo and snapshot default to the explorer view model's values. The repository and
            // snapshot constructors replace them.
            repoField = this.masterListViewModel.ExplorerViewModel.Repo;
            snapField = this.masterListViewModel.ExplorerViewModel.Snap;
            if (cache.IsArchiveEntity)
            {
                // Archive entities show their entity name with every ".folder" occurrence removed.
                Name = cache.ArchiveEntity.Name.Replace(".folder", "");
            }
            else
            {
                Name = cache.Name;
            }

            absolutePathField = cache.FullName;
            lengthField = cache.Length;
            archivedField = cache.LastWriteTime;

            if (cache.IsDirectory)
            {
                itemTypeField = ArchiveListViewItemType.Folder;
               extensionField = "File Folder";
                sizeInKBField = string.Empty;
            }
            else
            {
                itemTypeField = ArchiveListViewItemType.File;

                // Takes the text after the last dot of the final name, upper-cased: report.pdf
                // gives PDF. A name with no dot yields -1 here, so the whole name is used.
                int lastDot = nameField.LastIndexOf('.');
                extensionField = nameField.Substring(lastDot+1).ToUpper();
                // Rounds up to whole kilobytes. For example, 1500 bytes gives 1500/1024 = 1.46,
                // shown as "2 KB", and 0 bytes shows "0 KB".
                var sizeInKB = Math.Ceiling(lengthField / 1024.0);
                sizeInKBField = sizeInKB.ToString("N0") + " KB";
            }

            this.replyMessages = new ObservableCollection<TeamReplyMessageItemModel>();
            // Lets bindings watch the collection while other threads change it under
            // _lockReplyMsgCollection; attachments below use their own lock.
            BindingOperations.EnableCollectionSynchronization(this.replyMessages, this._lockReplyMsgCollection);

            this.attachments = new ObservableCollection<ChannelAttachmentItemModel>();
            BindingOperations.EnableCollectionSynchronization(this.attachments, this._lockAttachmentsCollection);
        }

        /// <summary>
        /// Row inside an archived site. A folder named by a Guid is the site row when the Guid
        /// equals the web's ID or siteId, or the list row when it equals the list's ID. Anything
        /// else keeps its base settings and records its full path as ListItemPath.
        /// </summary>
        public ArchiveListViewItemModel(ArchiveListViewModel masterListViewModel,
            FileSystemInfoCache cache, string siteId, ArchiveWebCache archiveWeb, ArchiveListCache archiveList)
            : this(masterListViewModel, cache)
        {
            this.archiveWebField = archiveWeb;
            this.archiveListField = archiveList;

            if (cache.IsDirectory)
            {
                Guid folderId = Guid.Empty;
                if (Guid.TryParse(cache.Name, out folderId))
                {
                    // The siteId comparison runs only when the web ID does not match. A non-empty
                    // siteId that is not a Guid then makes new Guid throw.
                    if (folderId.Equals(this.archiveWebField?.ID) || (!string.IsNullOrWhiteSpace(siteId) && folderId.Equals(new Guid(siteId))))
                    {
                        // These writes go straight to the fields, skipping GetTitleValue and
                        // change notification. A missing title shows "No title".
                        nameField = this.archiveWebField?.Title ?? "No title";
                        itemTypeField = ArchiveListViewItemType.ArchiveSite;
                        ImagePath = "pack://application:,,,/Images/subsite.png";
                        extensionField = "Web";
                        this.sizeInKBField = string.Empty;
                    }
                    else if (folderId.Equals(this.archiveListField?.ID))
                    {
                        nameField = this.archiveListField?.Title ?? "No title";
                        itemTypeField = ArchiveListViewItemType.ArchiveList;
                        // The list icon is List.png inside a folder named after the entry's full
                        // path plus ".config".
                        ImagePath = System.IO.Path.Combine(cache.FullName + ".config", "List.png");
                        extensionField = "List";
                        this.sizeInKBField = string.Empty;
                    }
                    else
                    {
                        this.ListItemPath = cache.FullName;
                    }
                }
                else
                {
                    this.ListItemPath = cache.FullName;
                }
            }
            else
            {
                this.ListItemPath = cache.FullName;
            }
        }

        /// <summary>
        /// Row inside an archived team. A folder named after the team ID, ignoring case, becomes
        /// the team row. A folder matching the channel ID becomes the channel row. Anything else
        /// records its full path as ListItemPath.
        /// </summary>
        public ArchiveListViewItemModel(ArchiveListViewModel masterListViewModel, 
            FileSystemInfoCache cache, ArchiveTeamCache archiveTeam, ArchiveChannelCache archiveChannel)
            : this(masterListViewModel, cache)
        {
            this.archiveTeamField = archiveTeam;
            this.archiveChannelField = archiveChannel;

            if (cache.IsDirectory)
            {
                if (string.Equals(cache.Name, this.archiveTeamField?.ID.ToString(), StringComparison.InvariantCultureIgnoreCase))
                {
                    nameField = this.archiveTeamField?.DisplayName ?? "No title";
                    itemTypeField = ArchiveListViewItemType.ArchiveSite;
                    ImagePath = @"pack://application:,,,/Resources/Images/Teams/Teams.jpeg";
                    extensionField = "Team";
                    this.sizeInKBField = string.Empty;
                }
                else if (string.Equals(cache.Name.Replace('_', ':'), this.archiveChannelField?.Id.ToString(), StringComparison.InvariantCultureIgnoreCase))
                {
                    nameField = this.archiveChannelField?.Name ?? "No title";
                    itemTypeField = ArchiveListViewItemType.ArchiveList;
                    ImagePath = @"pack://application:,,,/Resources/Images/Teams/channel-icon.jpg";
                    extensionField = "Channel";
                    this.sizeInKBField = string.Empty;
                }
                else
                {
                    this.ListItemPath = cache.FullName;
                }
            }
            else
            {
                this.ListItemPath = cache.FullName;
            }
        }

        /// <summary>
        /// Repository row over the repository's folder. Web, list and snapshot references are
        /// cleared, and the given repository replaces the explorer's.
        /// </summary>
        public ArchiveListViewItemModel(ArchiveListViewModel masterListViewModel, ArchiveRepository repo) : this(masterListViewModel, repo.RepoFolder)
        {
            archiveWebField = null;
            archiveListField = null;
            repoField = repo;
            snapField = null;
            nameField = repo.Name;
            itemTypeField = ArchiveListViewItemType.ArchiveRepository;
            extensionField = "Archive";
            this.sizeInKBField = string.Empty;
            ImagePath = "pack://application:,,,/Images/archive.png";
        }

        /// <summary>
        /// Snapshot row, named by its snapshot time converted to local time in short date and short
        /// time form.
        /// </summary>
        public ArchiveListViewItemModel(ArchiveListViewModel masterListViewModel, ArchiveSnap snap) : this(masterListViewModel, snap.SnapFolder)
        {
            archiveWebField = null;
            archiveListField = null;
            snapField = snap;
            repoField = snap.ContainingRepo;
            var snapDateTime = snap.SnapTime.ToLocalTime();
            nameField = snapDateTime.ToShortDateString() + " " + snapDateTime.ToShortTimeString();
            itemTypeField = ArchiveListViewItemType.ArchiveSnap;
            extensionField = "Snapshot";
            this.sizeInKBField = string.Empty;
            ImagePath = "pack://application:,,,/Images/snap.png";
            // Read before the background load starts, because LoadStatsAsync checks IsLocked.
            isLockedField = snapField.IsLocked();
            statsTextField = "Please wait...";
            // Once the load finishes, the continuation replaces the "Please wait..." placeholder
            // with the returned text.
            LoadStatsInBackground().ContinueWith(async (statsTask) =>
            {
                StatsText = await statsTask;
            });
        }

        #region Properties

        public ArchiveListViewModel MasterListViewModel
        {
            get { return masterListViewModel; }
        }

        public ArchiveWebCache ArchiveWeb => archiveWebField;

        public ArchiveListCache ArchiveList => archiveListField;

        public ArchiveTeamCache ArchiveTeam => archiveTeamField;

        public ArchiveChannelCache ArchiveChannel => archiveChannelField;

        public int FilterSelectedIndex
        {
            get
            {
                return this.filterSelectedIndexField;
            }
            set
            {
                this.filterSelectedIndexField = value;
                OnPropertyChanged("FilterSelectedIndex");
            }
        }

        public string Name
        {
            get
            {
                return this.nameField;
            }
            set
            {
                // Every assignment passes through GetTitleValue, so the stored name can differ
                // from the value given.
                this.nameField = this.fileSystemObjectField.GetTitleValue(value);
                OnPropertyChanged("Name");
            }
        }

        public string AbsolutePath
        {
            get
            {
                return this.absolutePathField;
            }
            set
            {
                this.absolutePathField = value;
                OnPropertyChanged("AbsolutePath");
            }
        }

        public string ImagePath
        {
            get
            {
                return this.imagePathField;
            }
            set
            {
                this.imagePathField = value;
                OnPropertyChanged("ImagePath");
            }
        }

        public string Extension
        {
            get
            {
                return this.extensionField;
            }
            set
            {
                this.extensionField = value;
                OnPropertyChanged("Extension");
            }
        }

        public long Length
        {
            get
            {
                return this.lengthField;
            }
            set
            {
                this.lengthField = value;
                OnPropertyChanged("Length");
            }
        }

        public string SizeInKB
        {
            get
            {
                return this.sizeInKBField;
            }
            set
            {
                this.sizeInKBField = value;
                OnPropertyChanged("SizeInKB");
            }
        }

        public bool ShowProgressBar
        {
            get
            {
                return this.showProgressBarField;
            }
            set
            {
                this.showProgressBarField = value;
                OnPropertyChanged("ShowProgressBar");
            }
        }

        public ArchiveListViewItemType ItemType
        {
            get
            {
                return this.itemTypeField;
            }
            set
            {
                this.itemTypeField = value;
                OnPropertyChanged("ItemType");
            }
        }

        public DateTime Archived
        {
            get
            {
                return this.archivedField;
            }
            set
            {
                this.archivedField = value;
                OnPropertyChanged("Archived");
            }
        }

        /// <summary>
        /// The setter raises no change notification. In this class, it is assigned by the site and
        /// team constructors for entries matching no site, list, team or channel.
        /// </summary>
        public string ListItemPath
        {
            get
            {
                return this.listItemPath;
            }
            set
            {
                this.listItemPath = value;
            }
        }

        public string StatsText
        {
            get
            {
                return this.statsTextField;
            }
            set
            {
                this.statsTextField = value;
                OnPropertyChanged("StatsText");
            }
        }

        public bool ShowReplyMessage
        {
            get
            {
                return this.showReplyMessageField;
            }
            set
            {
                this.showReplyMessageField = value;
                OnPropertyChanged("ShowReplyMessage");
            }
        }

        public bool ShowAttachments
        {
            get
            {
                return this.showAttachmentsField;
            }
            set
            {
                this.showAttachmentsField = value;
                OnPropertyChanged("ShowAttachments");
            }
        }

        public bool IsLocked
        {
            get
            {
                return this.isLockedField;
            }
            set
            {
                this.isLockedField = value;
                OnPropertyChanged("IsLocked");
            }
        }

        public ObservableCollection<string> PropertyCollection
        {
            get
            {
                return this.propertyCollection;
            }
            set
            {
                this.propertyCollection = value;
                OnPropertyChanged("PropertyCollection");
            }
        }

        public string From
        {
            get
            {
                return this.fromField;
            }
            set
            {
                this.fromField = value;
                OnPropertyChanged("From");
            }
        }

        public string TimeStamp
        {
            get
            {
                return this.timeStampField;
            }
            set
            {
                this.timeStampField = value;
                OnPropertyChanged("TimeStamp");
            }
        }

        public string Content
        {
            get
            {
                return this.contentField;
            }
            set
            {
                this.contentField = value;
                OnPropertyChanged("Content");
            }
        }

        public ObservableCollection<TeamReplyMessageItemModel> ReplyMessages
        {
            get
            {
                return this.replyMessages;
            }
            set
            {
                this.replyMessages = value;
                OnPropertyChanged("ReplyMessages");
            }
        }

        public ObservableCollection<ChannelAttachmentItemModel> Attachments
        {
            get
            {
                return this.attachments;
            }
            set
            {
                this.attachments = value;
                OnPropertyChanged("Attachments");
            }
        }

        public FileSystemInfoCache FileSystemObject
        {
            get
            {
                return fileSystemObjectField;
            }
        }

        public ArchiveRepository Repo
        {
            get
            {
                return repoField;
            }
        }

        public ArchiveSnap Snap
        {
            get
            {
                return snapField;
            }
        }

        public bool TripleDotVisibility
        {
            get
            {
                return tripleDotVisibilityField;
            }
            set
            {
                tripleDotVisibilityField = value;
                this.OnPropertyChanged("TripleDotVisibility");
            }
        }

        #endregion

        /// <summary>
        /// Runs LoadStatsAsync on the thread pool, so loading the snapshot logs does not occupy the
        /// constructing thread.
        /// </summary>
        private Task<string> LoadStatsInBackground()
        {
            return Task.Run<string>(LoadStatsAsync);
        }

        private async Task<string> LoadStatsAsync()
        {
            try
            {
                // A locked snapshot keeps the placeholder text instead of reading statistics.
                if (this.IsLocked)
                {
                    return "Please wait...";
                }

                ArchiveJobStatistics stats = await ArchiveJobStatistics.LoadProjectAsync(this.Snap.SnapLogsFolderPath);
                // Lists adds libraries and lists, and Items adds library items and list items. For
                // example, 2 libraries and 3 lists give "5 Lists".
                return $"{stats.ArchiveStatistics.TotalSitesExported} Webs, {stats.ArchiveStatistics.TotalLibrariesExported + stats.ArchiveStatistics.TotalListsExported} Lists, {stats.ArchiveStatistics.TotalLibraryItemsExported + stats.ArchiveStatistics.TotalListItemsExported} Items, {stats.Errors} Errors, {stats.Warnings} Warnings";
            }
            catch (Exception ex)
            {
                // On any exception, the message is logged and an empty string is returned, so
                // StatsText becomes empty.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveListViewItemModel), nameof(LoadStatsAsync), ex.Message);
            }

            return string.Empty;
        }
    }
}
