/*
 * Three explorer views; User is value 0 and so the default.
 */
namespace Manager.View
{
    public enum SharePointExplorerView
    {
        User,
        ListAndSites,
        Items
    }
}
