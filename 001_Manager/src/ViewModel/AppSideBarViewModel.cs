/*
 * Builds the fixed list of side bar entries in NavigationPage order and starts with Home selected;
 * the Restore entry is the same instance the helper updates.
 */
using System.Collections.ObjectModel;
using Core.ViewModel;
using Manager.Utilities;

namespace Manager.ViewModel
{
    /// <summary>
    /// The side bar's items, one per NavigationPage, and the one selected; the Restore item is
    /// handed to AppSideBarHelper so its badge can show the queued restore items.
    /// </summary>
    public sealed class AppSideBarViewModel : ViewModelBase
    {
        private readonly ObservableCollection<AppSideBarItem> sideBarItems;
        private AppSideBarItem selectedSideBarItem;

        public AppSideBarViewModel()
        {
            // Kept in a local so the item placed in the collection is the very one handed to
            // AppSideBarHelper; each name comes from nameof, so it matches a NavigationPage value.
            var restoreItem = new AppSideBarItem(nameof(NavigationPage.Restore), "Restore", "M8,1 A7,7 0 1 1 1,8 M1,3 L1,8 6,8");
            this.sideBarItems = new ObservableCollection<AppSideBarItem>
            {
                new AppSideBarItem(nameof(NavigationPage.Home), "Home", "M1,8 L8,1 15,8 13,8 13,15 3,15 3,8 Z"),
                restoreItem,
                new AppSideBarItem(nameof(NavigationPage.Search), "Search", "M6,1 A5,5 0 1 1 5.9,1 M9.5,9.5 L15,15"),
                new AppSideBarItem(nameof(NavigationPage.Settings), "Settings", "M8,4 A4,4 0 1 1 7.9,4 M8,0 L8,3 M8,13 L8,16 M0,8 L3,8 M13,8 L16,8"),
                new AppSideBarItem(nameof(NavigationPage.Help), "Help", "M5,5 A3,3 0 1 1 8,8 L8,11 M8,13 L8,15"),
                new AppSideBarItem(nameof(NavigationPage.Developer), "Developer dashboard", "M5,3 L1,8 5,13 M11,3 L15,8 11,13")
            };
            AppSideBarHelper.RestoreItem = restoreItem;
            // The field is set directly, so no change is raised during construction, and Home is
            // marked through its own IsSelected.
            this.selectedSideBarItem = this.sideBarItems[0];
            this.selectedSideBarItem.IsSelected = true;
        }

        public ObservableCollection<AppSideBarItem> SideBarItems => this.sideBarItems;

        public AppSideBarItem SelectedSideBarItem
        {
            get { return this.selectedSideBarItem; }
            set
            {
                // Only the reference changes and is announced; IsSelected on the old or new item
                // is not touched here.
                this.selectedSideBarItem = value;
                RaisePropertyChanged();
            }
        }
    }
}
