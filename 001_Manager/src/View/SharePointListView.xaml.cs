/*
 * Code-behind that toggles each item's ShowAnchors flag from pointer and selection events and
 * forwards add-to-archive requests to the view model. When this control's ShowAnchors property is
 * true, hovering an item turns its anchors on. Leaving an item turns them off unless it is
 * selected, and selecting or unselecting an item sets or clears the flag. Both the context menu
 * and the arrow button execute ExplorerViewModel.AddItemToArchiveCommand: the menu passes the view
 * model's SelectedItem, and the button passes the item bound to it.
 */
using Manager.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for SharePointListView.xaml
    /// </summary>
    public partial class SharePointListView : UserControl
    {
        /// <summary>
        /// Identifies the ShowAnchors dependency property
        /// </summary>
        public static readonly DependencyProperty ShowAnchorsProperty = DependencyProperty.Register("ShowAnchors", typeof(bool), typeof(SharePointListView), new PropertyMetadata(false));

        public SharePointListView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Determines whether the anchors are shown for list items
        /// </summary>
        public bool ShowAnchors
        {
            get { return (bool)GetValue(ShowAnchorsProperty); }
            set { SetValue(ShowAnchorsProperty, value); }
        }

        void AddItemMenu_Click(object sender, RoutedEventArgs e)
        {
            SharePointListViewModel viewModel = DataContext as SharePointListViewModel;
            // The menu acts on the selected item, not on the item under the pointer.
            SharePointListViewItemModel item = viewModel.SelectedItem;
            viewModel.ExplorerViewModel.AddItemToArchiveCommand.Execute(item);
        }

        void ArrowButton_Click(object sender, RoutedEventArgs e)
        {
            // The button's DataContext is its row's item model, so the button archives its own row
            // whether or not that row is selected.
            SharePointListViewItemModel item = (sender as Button)?.DataContext as SharePointListViewItemModel;

            if (item != null)
            {
                (DataContext as SharePointListViewModel).ExplorerViewModel.AddItemToArchiveCommand.Execute(item);
            }
        }

        void ItemBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            // Hover shows anchors only when the control-level ShowAnchors is on, while selection
            // shows them regardless of it.
            if (ShowAnchors)
            {
                ListViewItem container = sender as ListViewItem;

                SharePointListViewItemModel item = container?.Content as SharePointListViewItemModel;

                if (item != null)
                {
                    item.ShowAnchors = true;
                }
            }
        }

        void ItemBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            ListViewItem container = sender as ListViewItem;

            SharePointListViewItemModel item = container?.Content as SharePointListViewItemModel;

            // A selected item keeps its anchors after the pointer leaves, and
            // ListViewItem_Unselected clears them later.
            if (item != null && !container.IsSelected)
            {
                item.ShowAnchors = false;
            }
        }

		void ListViewItem_Selected(object sender, RoutedEventArgs e)
		{
			// e.Source is the ListViewItem whose selection changed.
			SharePointListViewItemModel item = (e.Source as ListViewItem)?.Content as SharePointListViewItemModel;

			if (item != null)
			{
				item.ShowAnchors = true;
			}
		}

		void ListViewItem_Unselected(object sender, RoutedEventArgs e)
		{
			SharePointListViewItemModel item = (e.Source as ListViewItem)?.Content as SharePointListViewItemModel;

			if (item != null)
			{
				item.ShowAnchors = false;
			}
		}
	}
}
