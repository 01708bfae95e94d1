/*
 * Holds one process-wide ICoreNavigation that any code may read or replace.
 */
using Manager.ViewModel;

namespace Manager.Utilities
{
    public static class NavigationHelper
    {
        public static ICoreNavigation Current { get; set; }

    }
}
