/*
 * Traversal strategies: regular folders, archive folders or Teams folders, in that order.
 */
namespace Core.FileSystem
{
    public enum FileSystemFolderTraversalType
    {
        RegularFolderTraversal,
        ArchiveFolderTraversal,
        TeamsFolderTraversal
    }
}
