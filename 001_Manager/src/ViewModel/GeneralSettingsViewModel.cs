/*
 * Holds the editable general settings of an archive (name, description, semicolon-separated tags
 * and a long-folder API choice). On save it copies these into the archive's settings object and
 * into the description and tags of related view models, then persists the settings asynchronously.
 * ArchiveSettingsViewModel must be assigned before a save. Any exception during the save,
 * including a null anywhere along the view-model chain, goes to the error logger and is not
 * rethrown. Name raises change notification but the save never writes it anywhere.
 */
namespace Manager.ViewModel
{
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using Core.ViewModel;
    using Core;
    using Core.Archive.Models;

    public class GeneralSettingsViewModel : ViewModelBase
    {
        /// <summary>
        /// Created on the first read of SaveCommand and reused after that.
        /// </summary>
        private RelayCommand _saveCommand;
        private string _name = string.Empty;
        private string _description = string.Empty;
        private string _tags = string.Empty;
        /// <summary>
        /// A three-way choice that the save turns into a nullable flag: application default becomes
        /// null, native becomes true and managed becomes false.
        /// </summary>
        private LongFolderSupportApiType _longFolderSupport;
        private ArchiveSettingsPageViewModel _archiveSettingsViewModel;

        public ICommand SaveCommand
        {
            get
            {
                return _saveCommand ??
                  (_saveCommand = new RelayCommand(async obj =>
                  {
                      // A null command parameter skips the save entirely, so the view must bind a
                      // non-null CommandParameter.
                      if (obj != null)
                      {
                          await SaveArchiveSettings();
                      }
                  }));
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                _name = value;
                OnPropertyChanged("Name");
            }
        }

        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                _description = value;
                OnPropertyChanged("Description");
            }
        }

        public string Tags
        {
            get
            {
                return _tags;
            }
            set
            {
                _tags = value;
                OnPropertyChanged("Tags");
            }
        }
        
        public LongFolderSupportApiType LongFolderSupport
        {
            get
            {
                return _longFolderSupport;
            }
            set
            {
                _longFolderSupport = value;
                OnPropertyChanged("LongFolderSupport");
            }
        }
        
        public ArchiveSettingsPageViewModel ArchiveSettingsViewModel
        {
            get
            {
                return _archiveSettingsViewModel;
            }
            set
            {
                _archiveSettingsViewModel = value;
            }
        }

        private async Task SaveArchiveSettings()
        {
            try
            {
                var settings = ArchiveSettingsViewModel.Settings;
                settings.Description = this.Description;
                // Splits on ';' without trimming, so "a; b" gives ["a", " b"], and an empty string
                // gives one empty tag. A null Tags leaves settings.Tags null.
                settings.Tags = this.Tags?.Split(';').ToList();
                // A value outside the three cases leaves UseNativeFileSystemApi as it was.
                switch (LongFolderSupport)
                {
                    case LongFolderSupportApiType.UseApplicationDefault:
                        settings.UseNativeFileSystemApi = null;
                        break;
                    case LongFolderSupportApiType.UseNativeFileSystemApi:
                        settings.UseNativeFileSystemApi = true;
                        break;
                    case LongFolderSupportApiType.UseManagedFileSystemApi:
                        settings.UseNativeFileSystemApi = false;
                        break;
                }
                // The chained assignment gives both view models the same description, and they
                // receive the raw tag string rather than the split list.
                ArchiveSettingsViewModel.RepositoryPageViewModel.Description = 
                    ArchiveSettingsViewModel.Description = this.Description;
                ArchiveSettingsViewModel.RepositoryPageViewModel.Tags = 
                    ArchiveSettingsViewModel.Tags = this.Tags;
                // Updates the selected item on the home page so the repository list shows the edit
                // without reloading. These steps run before SaveAsync, so an exception here leaves
                // the settings changed in memory but not saved.
                ArchiveSettingsViewModel.RepositoryPageViewModel.HomePageViewModel.SelectedRepoItem.Description = this.Description;
                ArchiveSettingsViewModel.RepositoryPageViewModel.HomePageViewModel.SelectedRepoItem.Tags = this.Tags;
                await settings.SaveAsync();
            }
            catch (Exception ex)
            {
                // Only the message is logged, with an empty Guid, and the caller is not told the
                // save failed.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(GeneralSettingsViewModel), "SaveArchiveSettings", ex.Message);
            }
        }
    }
}
