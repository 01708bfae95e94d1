/*
 * Holds the display state of one sidebar entry: a name, tooltip, geometry path string, numeric
 * badge and selection flag. Each setter passes its property name, backing field and new value to
 * the base class Set, so views bound by those names can follow changes.
 */
namespace Manager.ViewModel
{
    using Core.Utilities;
    using Core.ViewModel;

    public sealed class AppSideBarItem : ViewModelBase
    {
        private string itemName;
        private string tooltipText;
        private string itemGeometryPath;
        private bool isSelected;
        private long badgeText;

        /// <summary>
        /// Fills fixed sample text and an empty geometry path; BadgeText stays 0 and IsSelected
        /// false until set.
        /// </summary>
        public AppSideBarItem()
        {
            this.itemName = "Test";
            this.tooltipText = "Testing";
            this.itemGeometryPath = "";
        }

        public AppSideBarItem(string itemName, string tooltipText, string itemGeometryPath)
        {

            this.itemName = itemName;
            this.tooltipText = tooltipText;
            this.itemGeometryPath = itemGeometryPath;
        }

        public string ItemName
        {
            get { return this.itemName; }
            set { this.Set("ItemName", ref this.itemName, value); }
        }

        public string TooltipText
        {
            get { return this.tooltipText; }
            set { this.Set("TooltipText", ref this.tooltipText, value); }
        }

        public string ItemGeometryPath
        {
            get { return this.itemGeometryPath; }
            set { this.Set("ItemGeometryPath", ref this.itemGeometryPath, value); }
        }

        /// <summary>
        /// Despite its name this holds a long count, which starts at 0.
        /// </summary>
        public long BadgeText
        {
            get { return badgeText; }
            set { this.Set("BadgeText", ref this.badgeText, value); }
        }

        public bool IsSelected
        {
            get { return this.isSelected; }
            set { this.Set("IsSelected", ref this.isSelected, value); }
        }
    }
}
