/*
 * Kinds of target a restore can write to: web, list, folder or item.
 */
namespace Core.Restore.Models
{
    public enum RestoreTargetType
    {
        Web,
        List,
        Folder,
        Item
    }
}
