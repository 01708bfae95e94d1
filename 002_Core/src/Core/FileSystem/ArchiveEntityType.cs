/*
 * Kinds of entry inside an archive: list item, file or folder.
 */
namespace Core.FileSystem
{
    public enum ArchiveEntityType
    {
        ListItem,
        File,
        Folder
    }
}
