/*
 * Carries one breadcrumb entry: the folder cache and its optional archive context, fixed at
 * construction, plus a display name and path that notify the view when set.
 */
using Core.Archive;
using Core.Archive.Teams;
using Core.FileSystem;
using Core.ViewModel;

namespace Manager.ViewModel
{
    /// <summary>
    /// One crumb of the archive breadcrumb: the folder it stands for and the archived web, list,
    /// team and channel that folder belongs to.
    /// </summary>
    public class ArchiveBreadcrumbItemViewModel : ViewModelBase
    {
        private string name;
        private string absolutePath;

        /// <summary>
        /// Only the breadcrumb and the folder are required; a crumb made without a web, list, team
        /// or channel keeps them null for its lifetime.
        /// </summary>
        public ArchiveBreadcrumbItemViewModel(ArchiveBreadcrumbViewModel breadcrumbViewModel, FileSystemInfoCache fileSystemObject,
            ArchiveWebCache archiveWeb = null, ArchiveListCache archiveList = null, ArchiveTeamCache archiveTeam = null, ArchiveChannelCache archiveChannel = null)
        {
            BreadcrumbViewModel = breadcrumbViewModel;
            FileSystemObject = fileSystemObject;
            ArchiveWeb = archiveWeb;
            ArchiveList = archiveList;
            ArchiveTeam = archiveTeam;
            ArchiveChannel = archiveChannel;
        }

        public ArchiveBreadcrumbViewModel BreadcrumbViewModel { get; }
        public FileSystemInfoCache FileSystemObject { get; }
        public ArchiveWebCache ArchiveWeb { get; }
        public ArchiveListCache ArchiveList { get; }
        public ArchiveTeamCache ArchiveTeam { get; }
        public ArchiveChannelCache ArchiveChannel { get; }
        /// <summary>
        /// Both categories start as ArchiveFolder and can be reassigned later; such changes raise
        /// no notification.
        /// </summary>
        public ItemCategory ItemCategory { get; set; } = ItemCategory.ArchiveFolder;
        public ArchiveItemCategory ArchiveItemCategory { get; set; } = ArchiveItemCategory.ArchiveFolder;

        public string Name
        {
            get { return name; }
            // Notifies on every set, even when the value is unchanged.
            set { name = value; OnPropertyChanged(); }
        }

        public string AbsolutePath
        {
            get { return absolutePath; }
            set { absolutePath = value; OnPropertyChanged(); }
        }
    }
}
