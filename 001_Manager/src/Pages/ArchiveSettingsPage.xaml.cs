/*
 * Code-behind for a settings page that shows a list of tabs and swaps one detail view into
 * containerGrid for the chosen tab. On load it runs the page view model's LoadSettingsCommand on
 * the dispatcher, focuses the tab list and shows the general settings by default. Tab clicks and
 * list selection changes both go through OnTabSelection, which picks a renderer by the tab's
 * SettingsName text. Each renderer reads the page view model from DataContext, builds a new view
 * and view model, clears the grid and inserts the new view, so only one detail view is shown at a
 * time. Back, close and expand buttons hand off to the frame's navigation service or the base
 * page.
 */
using Core.Archive.Models;
using Manager.Model;
using Manager.ViewModel;
using System;
using System.Windows.Controls;
using System.Windows;
using Manager.View;
using System.Windows.Input;
using System.Windows.Data;
using System.Windows.Navigation;
using PelveraTaskScheduler;

namespace Manager.Pages
{
    /// <summary>
    /// Interaction logic for ArchiveSettingsPage.xaml
    /// </summary>
    public partial class ArchiveSettingsPage : ContentPage
    {
        // Constructor
        public ArchiveSettingsPage() : base(Guid.NewGuid())
        {
            InitializeComponent();
        }        
        private void OnTabsCollectionFilter(object sender, FilterEventArgs e)
        {
            // Every item passes the filter, so the collection view shows all tabs.
            e.Accepted = true;
        }
        private void OnTabSelectionMouseDown(object sender, MouseButtonEventArgs e)
        {
            Border selectedTab = sender as Border;

            if (selectedTab != null)
            {
                // Tag is expected to hold the tab's item; if it holds anything else, settingItem
                // is null and OnTabSelection does nothing.
                ArchiveSettingItemViewModel settingItem = selectedTab.Tag as ArchiveSettingItemViewModel;

                OnTabSelection(settingItem);
            }
        }
        /// <summary>
        /// The dispatcher work is awaited first, so base.OnPageLoaded runs only after the load
        /// command, the focus call and the default render have run.
        /// </summary>
        protected override async void OnPageLoaded()
        {
            // Get the current application
            await Application.Current.Dispatcher.BeginInvoke(() =>
            {
                (DataContext as ArchiveSettingsPageViewModel).LoadSettingsCommand.Execute(this);
                // The load command is executed before RenderGeneralSettings builds its view from
                // vm.Settings.
                tabListView.Focus();
                RenderGeneralSettings();
            }, new object[] { });

            // Call base
            base.OnPageLoaded();
        }
        /// <summary>
        /// Tabs are matched by exact, case-sensitive SettingsName text; a tab with any other name
        /// leaves the current detail view in place.
        /// </summary>
        private void OnTabSelection(ArchiveSettingItemViewModel tab)
        {
            // Check if valid tab
            if (tab != null)
            {
                // If this is the scheduel settings tab
                if (tab.SettingsName == "Schedule Settings")
                {
                    RenderScheduleSettings(tab);
                }
                else if (tab.SettingsName == "General Settings")
                {
                    RenderGeneralSettings();
                }
                else if (tab.SettingsName == "Threshold Settings")
                {
                    RenderThresholdSettings();
                }
            }
        }
        private void RenderThresholdSettings()
        {
            ArchiveSettingsPageViewModel vm = this.DataContext as ArchiveSettingsPageViewModel;

            // Create the threshold settings
            ThresholdSettingsView view = new ThresholdSettingsView();
            // The threshold view model is built directly from the page view model's Settings
            // object.
            ThresholdSettingsViewModel viewModel = new ThresholdSettingsViewModel(vm.Settings);

            view.DataContext = viewModel;

            // Clear children
            if (containerGrid.Children.Count > 0)
                containerGrid.Children.Clear();

            // Update the details grid
            containerGrid.Children.Insert(0, view);
        }
        private void RenderScheduleSettings(ArchiveSettingItemViewModel tab)
        {
            // Get the page view model
            ArchiveSettingsPageViewModel vm = this.DataContext as ArchiveSettingsPageViewModel;

            // Create the details view control
            JobScheduleView view = new JobScheduleView();
            // The schedule view model takes the page's RepositoryPageViewModel and then gets the
            // page's Name.
            JobScheduleViewModel viewModel = new JobScheduleViewModel(vm.RepositoryPageViewModel);

            // Update name
            viewModel.Name = vm.Name;

            // Update data context
            view.DataContext = viewModel;

            ScheduleTaskSettings scheduleSettings = new ScheduleTaskSettings();

            // Clear children
            if (containerGrid.Children.Count > 0)
                containerGrid.Children.Clear();

            // Update the details grid
            containerGrid.Children.Insert(0, view);
        }
        private void RenderGeneralSettings()
        {
            // Get the page view model
            ArchiveSettingsPageViewModel vm = this.DataContext as ArchiveSettingsPageViewModel;

            // Create the general settings
            GeneralSettingsView view = new GeneralSettingsView();
            GeneralSettingsViewModel viewModel = new GeneralSettingsViewModel();

            // Get the archive settings
            ArchiveSettings settings = vm.Settings;

            viewModel.Name = settings.Name;
            viewModel.Description = settings.Description;            
            // Tags are joined into one semicolon-separated string, so tags "a" and "b" become
            // "a;b".
            viewModel.Tags = string.Join(";", settings.Tags);

            // The nullable flag maps to three choices: true gives the native API, false gives the
            // managed API, and no value gives the application default.
            if (settings.UseNativeFileSystemApi.HasValue)
            {
                if (settings.UseNativeFileSystemApi.Value)
                {
                    viewModel.LongFolderSupport = Manager.ViewModel.LongFolderSupportApiType.UseNativeFileSystemApi;
                }
                else
                {                    
                    viewModel.LongFolderSupport = Manager.ViewModel.LongFolderSupportApiType.UseManagedFileSystemApi;
                }
            }
            else
            {
                viewModel.LongFolderSupport = Manager.ViewModel.LongFolderSupportApiType.UseApplicationDefault;
            }

            // Gives the general settings view model a reference back to the page view model.
            viewModel.ArchiveSettingsViewModel = vm;

            // Set data context
            view.DataContext = viewModel;

            // Clear children
            if (containerGrid.Children.Count > 0)
                containerGrid.Children.Clear();

            // Update the details grid
            containerGrid.Children.Insert(0, view);
        }
        private void OnTabsSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // This handler dispatches the same way a tab click does; a null selection is ignored.
            object selectedItem = tabListView.SelectedItem;

            if(selectedItem != null)
            {
                ArchiveSettingItemViewModel settingItem = selectedItem as ArchiveSettingItemViewModel;

                OnTabSelection(settingItem);
            }
        }
        private void OnBackButtonMouseDown(object sender, MouseButtonEventArgs e)
        {
            // The main window is cast to MainWindow to reach its mainFrame; the page goes back
            // only when the frame has history.
            NavigationService ns = (Application.Current.MainWindow as MainWindow).mainFrame.NavigationService;

            if (ns.CanGoBack)
            {
                // Go back
                ns.GoBack();
            }
        }
        private void OnCloseButtonClick(object sender, RoutedEventArgs e)
        {
            CancelFlyoutOrPage();
        }
        private void OnExpandButtonClicked(object sender, RoutedEventArgs e)
        {
            Button expandButton = sender as Button;
            ActionButtonViewModel viewModel = expandButton.Content as ActionButtonViewModel;

            // The geometry that TogglePageExpansion returns is stored on the button's view model
            // as its GeometryData.
            viewModel.GeometryData = TogglePageExpansion();        
        }
    }
}
