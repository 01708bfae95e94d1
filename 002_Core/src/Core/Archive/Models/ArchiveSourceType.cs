/*
 * Kinds of source an archive operation can start from, web to channel.
 */
namespace Core.Archive.Models
{
    public enum ArchiveSourceType
    {
        Web,
        List,
        Library,
        Folder,
        File,
        ListItem,
        Team,
        Channel
    }
}
