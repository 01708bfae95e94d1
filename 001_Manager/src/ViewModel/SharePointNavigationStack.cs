/*
 * Holds bindable navigation state: a list of breadcrumb trails, each a list of items, plus an
 * integer index, and raises a change notification when either property is assigned.
 */
using System.Collections.Generic;

namespace Manager.ViewModel
{
    public class SharePointNavigationStack : Core.ViewModel.ViewModelBase
    {
        private int _navigationIndex;
        public int NavigationIndex
        {
            get { return _navigationIndex; }
            set { _navigationIndex = value; RaisePropertyChanged("NavigationIndex"); }
        }

        private List<List<SharePointBreadcrumbItemViewModel>> _navigationStackItems = new List<List<SharePointBreadcrumbItemViewModel>>();
        public List<List<SharePointBreadcrumbItemViewModel>> NavigationStackItems
        {
            get { return _navigationStackItems; }
            // Notification fires only when the whole list is replaced, not when items are added to
            // it.
            set { _navigationStackItems = value; RaisePropertyChanged("NavigationStackItems"); }
        }
    }
}
