/*
 * Kinds of source a restore can read from, web to list item.
 */
namespace Core.Restore.Models
{
    public enum RestoreSourceType
    {
        Web,
        List,
        Library,
        Folder,
        File,
        ListItem
    }
}
