using Manager.Pages;
using System.Windows.Navigation;

namespace Manager.Utilities
{
    /// <summary> 
    /// A class that defines a contract to support application navigation behavior.
    /// </summary>
    public interface ICoreNavigation
    {
        /// <summary>
        /// Navigate replaces the main page, while ShowInsideFlyout shows a page in a flyout that
        /// CloseFlyout dismisses.
        /// </summary>
        void Navigate(ContentPage page);
        void ShowInsideFlyout(ContentPage page);
        void CloseFlyout();
        NavigationService MainNavigationService { get; }
    }
}
