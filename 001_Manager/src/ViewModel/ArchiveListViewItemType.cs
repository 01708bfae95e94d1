/*
 * Row kinds an archive list view shows; File is value 0, the default.
 */
namespace Manager.ViewModel
{
    public enum ArchiveListViewItemType
    {
        File,
        Folder,
        ArchiveRepository,
        ArchiveSnap,
        ArchiveSite,
        ArchiveList,
        ArchiveListItem,
        ArchiveListItemHistory,
        ArchiveFolder
    }
}
