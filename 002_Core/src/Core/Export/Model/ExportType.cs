/*
 * Kinds of content an export can target, from web to messages.
 */
namespace Core.Export.Model
{
    public enum ExportType
    {
        Web,
        List,
        Library,
        Folder,
        File,
        ListItem,
        Team,
        Channel,
        Messages
    }
}
