/*
 * Archive item kinds, from file-system objects down to archived files; Unknown is default.
 */
namespace Manager.ViewModel
{
    public enum ArchiveItemCategory
    {
        Unknown,
        FileSystemObject,
        CommonArchiveFolderPath,
        ArchiveRepository,
        ArchiveSnap,
        ArchiveSite,
        ArchiveList,
        ArchiveFolder,
        ArchiveFile
    }
}
