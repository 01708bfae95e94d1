/*
 * How a file-system object relates to an archive, Unknown being the default.
 */
namespace Core.FileSystem
{
    public enum FileSystemAssociationType
    {
        Unknown,
        RegularFileSystemObject,
        ArchiveRoot,
        ArchiveWeb,
        ArchiveList,
        ArchiveFolder,
        ArchiveFile
    }
}
