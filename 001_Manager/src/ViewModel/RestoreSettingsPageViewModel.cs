/*
 * Backs the restore settings page. It holds the list of setting entries, the selected index, and
 * references to the schedule, domain-mapping, home-page and repository view models that callers
 * assign. LoadSettingsCommand fills the list with the "Schedule Settings" and "Domain Mapping"
 * entries the first time it runs with a non-null parameter. Only SettingsItems, Description and
 * Tags raise change notifications; the other properties are plain storage, so bound views do not
 * see later changes to them.
 */
using Core.Restore.Models;
using Core.ViewModel;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Manager.Utilities;

namespace Manager.ViewModel
{
    public class RestoreSettingsPageViewModel : ViewModelBase
    {
        ObservableCollection<RestoreSettingItemViewModel> settingsItems = new ObservableCollection<RestoreSettingItemViewModel>();
        int selectedIndex = 0;
        string nameValue = string.Empty;
        string descriptionValue = string.Empty;
        string tagsValue = string.Empty;
        RestoreSettings settings;

        JobScheduleViewModel taskSchedulerViewModel;

        DomainMappingViewModel domainMappingViewModel;
        RestoreHomePageViewModel restoreHomePageViewModel;
        RepositoryPageViewModel repositoryPageViewModel;

        /// <summary>
        /// Every referenced view model starts null; callers assign them through the properties.
        /// </summary>
        public RestoreSettingsPageViewModel()
        {
        }
  public ObservableCollection<RestoreSettingItemViewModel> SettingsItems { get { return settingsItems; } set { settingsItems = value; NotifyPropertyChanged("SettingsItems"); } }
        public int SelectedIndex { get { return selectedIndex; } set { selectedIndex = value; } }
        public string Name { get { return nameValue; } set { nameValue = value; } }
        public string Description { get { return descriptionValue; } set { descriptionValue = value; NotifyPropertyChanged("Description"); } }
        public string Tags { get { return tagsValue; } set { tagsValue = value; NotifyPropertyChanged("Tags"); } }

        public RestoreSettings Settings { get { return settings; } set { settings = value; } }
        public JobScheduleViewModel JobScheduleViewModel { get { return taskSchedulerViewModel; } set { taskSchedulerViewModel = value; } }
        public DomainMappingViewModel DomainMappingViewModel { get { return domainMappingViewModel; } set { domainMappingViewModel = value; } }
        public RestoreHomePageViewModel RestoreHomePageViewModel { get { return restoreHomePageViewModel; } set { restoreHomePageViewModel = value; } }
        public RepositoryPageViewModel RepositoryPageViewModel
        {
            get
            {
                return repositoryPageViewModel;
            }
            set
            {
                repositoryPageViewModel = value;
            }
        }

        private ICommand loadSettingsCommand;

        public ICommand LoadSettingsCommand
        {
            get
            {
                return loadSettingsCommand ??
                    (loadSettingsCommand = new RelayCommand((obj) =>
                    {
                        // The non-short-circuit & evaluates both operands, but the outcome matches
                        // && here. Entries are added only when a parameter is passed and the list
                        // is still empty, so running the command again, for example on each page
                        // load, does not duplicate them.
                        if (obj != null & this.settingsItems.Count == 0)
                        {
                            this.settingsItems.Add(new RestoreSettingItemViewModel()
                            {
                                SettingsName = "Schedule Settings"
                            });

                            this.settingsItems.Add(new RestoreSettingItemViewModel()
                            {
                                    SettingsName = "Domain Mapping"
                            });
                        }
                    }));
            }
        } 
    }
}
