/*
 * Lists the restore setting categories and shows a matching editor in SettingsDetailsGrid for
 * whichever one is chosen. Both list selection and a mouse-up on an item's Border go through
 * ProcessSettings, which compares the item's SettingsName with two literal names and calls
 * ScheduleSettings or DataMappingSettings. Each of those clears the grid and inserts a new view
 * bound to a new view model built from the page's RestoreSettingsPageViewModel. On load the
 * settings command runs, the list takes focus and the schedule editor is shown by default.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Manager.Dialogs;
using Manager.View;
using Manager.ViewModel;
using PelveraTaskScheduler;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for RestoreSettingsPage.xaml
    /// </summary>
    public partial class RestoreSettingsPage : ContentPage
    {
        /// <summary>
        /// A freshly generated Guid goes to the base constructor, so no two instances of this page
        /// share that value.
        /// </summary>
        public RestoreSettingsPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }

        private void SettingsItemsSort(object sender, FilterEventArgs e)
        {
            // Every item is accepted, so the view shows the full SettingsItems list in source
            // order; despite the name, no sorting happens here.
            e.Accepted = true;
        }

        /// <summary>
        /// The Border's Tag is expected to hold the item's view model; any other Tag becomes null,
        /// and ProcessSettings ignores null.
        /// </summary>
        private void SettingsItemsMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var focusedElement = sender as Border;
            if (focusedElement != null)
            {
                var itemViewModel = focusedElement.Tag as RestoreSettingItemViewModel;
                ProcessSettings(itemViewModel);
            }
        }

        /// <summary>
        /// The queued work is awaited before base.OnPageLoaded runs, so the settings command has
        /// executed, with the page as its parameter, and the schedule editor is in place first.
        /// </summary>
        protected override async void OnPageLoaded()
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                (DataContext as RestoreSettingsPageViewModel).LoadSettingsCommand.Execute(this);
                RestoreItems.Focus();
                ScheduleSettings();
            }));
            base.OnPageLoaded();
        }

        /// <summary>
        /// Builds the domain mapping editor over the parent view model's Settings; removing
        /// existing children first keeps a single editor in the grid.
        /// </summary>
        private void DataMappingSettings()
        {
            var parentViewModel = DataContext as RestoreSettingsPageViewModel;

            var view = new DomainMappingView();
            var viewModel = new DomainMappingViewModel(parentViewModel.Settings);
            view.DataContext = viewModel;

            var settings = new ScheduleTaskSettings();
            if (SettingsDetailsGrid.Children.Count > 0)
            {
                SettingsDetailsGrid.Children.Clear();
            }

            SettingsDetailsGrid.Children.Insert(0, view);
        }

        /// <summary>
        /// Names are compared exactly and case-sensitively; a null item or any other name leaves
        /// the current editor in place.
        /// </summary>
        private void ProcessSettings(RestoreSettingItemViewModel itemViewModel)
        {
            if (itemViewModel != null)
            {
                if (itemViewModel.SettingsName == "Schedule Settings")
                {
                    ScheduleSettings();
                }
                else if (itemViewModel.SettingsName == "Domain Mapping")
                {
                    DataMappingSettings();
                }
            }
        }

        /// <summary>
        /// The view model gets the parent's RestoreHomePageViewModel and a fixed job name before
        /// binding; each call discards the previous view and builds new instances.
        /// </summary>
        private void ScheduleSettings()
        {
            var parentViewModel = DataContext as RestoreSettingsPageViewModel;

            var view = new JobScheduleView();
            var viewModel = new JobScheduleViewModel(parentViewModel.RestoreHomePageViewModel);
            viewModel.Name = "DockitArchiverRestoreJob";
            view.DataContext = viewModel;

            var settings = new ScheduleTaskSettings();
            if (SettingsDetailsGrid.Children.Count > 0)
            {
                SettingsDetailsGrid.Children.Clear();
            }
            SettingsDetailsGrid.Children.Insert(0, view);
        }

        /// <summary>
        /// Reads RestoreItems.SelectedItem rather than the event args; a cleared selection gives
        /// null and nothing changes.
        /// </summary>
        private void SettingsItemsSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var item = RestoreItems.SelectedItem;
            if (item != null)
            {
                var itemViewModel = item as RestoreSettingItemViewModel;
                ProcessSettings(itemViewModel);
            }
        }

        /// <summary>
        /// Goes back in the main window's mainFrame only when its journal has an entry; the cast
        /// assumes MainWindow is the application's main window.
        /// </summary>
        private void BackClicked(object sender, MouseButtonEventArgs e)
        {
            var productdCXClicked = (Application.Current.MainWindow as MainWindow).mainFrame.NavigationService;

            if (productdCXClicked.CanGoBack)
            {
                productdCXClicked.GoBack();
            }
        }

        private void PageCloseControlClicked(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }

        /// <summary>
        /// The button's Content is its ActionButtonViewModel, whose GeometryData is replaced with
        /// the value TogglePageExpansion returns.
        /// </summary>
        private void TogglePageCommandClicked(object sender, RoutedEventArgs e)
        {
            ((((sender as Button).Content as ActionButtonViewModel).GeometryData)) = TogglePageExpansion();
        }
    }
}
