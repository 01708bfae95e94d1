/*
 * A sidebar control that turns ListBox selection changes and mouse presses into one bubbling
 * SideBarItemClicked routed event. Its Source is the view model's selected item, which MainWindow
 * uses to pick the page.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Manager.Utilities;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for AppSideBar.xaml
    /// </summary>
    public partial class AppSideBar : ContentControl
    {        
        /// <summary>
        /// Bubble routing lets an ancestor such as the main window handle clicks without a direct
        /// reference to this control.
        /// </summary>
        public static readonly RoutedEvent SideBarItemClickedEvent = EventManager.RegisterRoutedEvent(nameof(SideBarItemClicked), 
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler), typeof(AppSideBar));

        public event RoutedEventHandler SideBarItemClicked
        {
            add
            {
                this.AddHandler(SideBarItemClickedEvent, value);
            }
            remove
            {
                this.RemoveHandler(SideBarItemClickedEvent, value);
            }
        }

        public AppSideBar()
        {
            InitializeComponent();
        }
        
        
        /// <summary>
        /// Reads SelectedSideBarItem from an AppSideBarViewModel DataContext. If the DataContext is
        /// not that type, the failure is logged and no event is raised.
        /// </summary>
        private void RaiseSideBarItemClickedEvent()
        {
            try
            {
                var source = this.DataContext as ViewModel.AppSideBarViewModel;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(SideBarItemClickedEvent);
                newEventArgs.Source = source.SelectedSideBarItem;
                RaiseEvent(newEventArgs);
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, nameof(MainWindow), nameof(RaiseSideBarItemClickedEvent), ex.Message);
            }
        }

        private void ListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                RaiseSideBarItemClickedEvent();
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, nameof(MainWindow), nameof(ListBox_SelectionChanged), ex.Message);
            }
        }

        /// <summary>
        /// PreviewMouseDown runs before the ListBox changes its selection, so pressing an already
        /// selected item still raises the event; SelectionChanged alone would not raise it in that
        /// case.
        /// </summary>
        private void ListBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                RaiseSideBarItemClickedEvent();
            }
            catch (System.Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, nameof(MainWindow), nameof(ListBox_PreviewMouseDown), ex.Message);
            }
        }        
    }
}
