namespace Manager.Utilities
{
    /// <summary>
    /// Helper to navigate side bar controls
    /// </summary>
    public class AppSideBarHelper
    {
        /// <summary>
        /// Restore item
        /// </summary>
        public static ViewModel.AppSideBarItem RestoreItem { get; internal set; }
    }
}
