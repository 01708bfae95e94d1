/*
 * Marks an item as root or other; Root is the default value.
 */
namespace Manager.ViewModel
{
    public enum RootItemCategory
    {
        Root,
        Other
    }
}
