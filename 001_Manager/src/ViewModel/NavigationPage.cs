namespace Manager.ViewModel
{
    /// <summary>
    /// The pages the side bar leads to; an item's name is the name of one of these values.
    /// </summary>
    public enum NavigationPage
    {
        Home,
        Restore,
        Search,
        Settings,
        Help,
        Developer
    }
}
