/*
 * Backs the page for choosing restore items and shares its state with the restore home page. The
 * constructor copies the home page's Settings and ItemsToRestoreViewModel references, so both
 * pages work on the same items view model instance. If those properties are later replaced on the
 * home page, this page does not see the change. The parameterless constructor leaves every
 * reference null, and Repo raises no change notification.
 */
using Core.Restore.Models;
using Core.ViewModel;
using Manager.Utilities;
using System.Data.SqlTypes;
using System.Windows;
using System.Windows.Controls;
using Core.Archive;

namespace Manager.ViewModel
{
    public sealed class RestoreItemsPageViewModel : ViewModelBase
    {
        string nameValue, descriptionValue, tagsValue;
        ArchiveRepository repository;
        RestoreSettings settings;

        ItemsToRestoreViewModel itemsToRestoreViewModel;
        RestoreHomePageViewModel restoreHomePageViewModel;

        public RestoreItemsPageViewModel()
        {
        }

        public RestoreItemsPageViewModel(RestoreHomePageViewModel restoreHomePageViewModel)
        {
            this.restoreHomePageViewModel = restoreHomePageViewModel;
            this.settings = restoreHomePageViewModel.Settings;
            this.itemsToRestoreViewModel = restoreHomePageViewModel.ItemsToRestoreViewModel;
        }

        public string Name { get { return nameValue; } set { nameValue = value; NotifyPropertyChanged("Name"); } }
        public ArchiveRepository Repo { get { return repository; } set { repository = value; } }
        public string Description { get { return descriptionValue; } set { descriptionValue = value; NotifyPropertyChanged("Description"); } }
        public string Tags { get { return tagsValue; } set { tagsValue = value; NotifyPropertyChanged("Tags"); } }

        public ItemsToRestoreViewModel ItemsToRestoreViewModel
        {
            get
            {
                return itemsToRestoreViewModel;
            }
            set
            {
                itemsToRestoreViewModel = value;
                NotifyPropertyChanged("ItemsToRestoreViewModel");
            }
        }
        public RestoreHomePageViewModel RestoreHomePageViewModel
        {
            get
            {
                return this.restoreHomePageViewModel;
            }
            set
            {
                // Assigning a new home page does not refresh the settings or items references
                // copied in the constructor.
                restoreHomePageViewModel = value;
                NotifyPropertyChanged("RestoreHomePageViewModel");
            }
        }
    }
}
