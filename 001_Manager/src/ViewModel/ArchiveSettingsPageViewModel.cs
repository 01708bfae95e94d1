/*
 * Holds the state behind a repository's archive settings page. That state is a list of
 * setting-section items, the selected index, the name, description and tags, and references to an
 * ArchiveSettings model and the repository page view model. LoadSettingsCommand fills the list
 * with three fixed sections the first time it runs with a non-null parameter. Description, Tags
 * and SettingsItems raise change notifications. Name, SelectedIndex, Settings and
 * RepositoryPageViewModel only store their values.
 */
using Core.Archive.Models;
using Core.ViewModel;
using Manager.Model;
using System.Collections.ObjectModel;
using System.Windows.Input;

namespace Manager.ViewModel
{
    public class ArchiveSettingsPageViewModel : Core.ViewModel.ViewModelBase
    {
        #region Private members

        /// <summary>
        /// The list starts empty, which lets LoadSettingsCommand seed it. If the collection is
        /// replaced through SettingsItems, the command works on the new one and seeds it only if it
        /// is empty.
        /// </summary>
        private ObservableCollection<ArchiveSettingItemViewModel> mSettingsItems = new ObservableCollection<ArchiveSettingItemViewModel>(); 
        private int mSelectedIndex;
        private RelayCommand mLoadSettingsCommand;
        private string mName = string.Empty;
        private string mDescription = string.Empty;
        private string mTags = string.Empty;
        private ArchiveSettings mSettings;
        private RepositoryPageViewModel mRepositoryPageViewModel;
        #endregion

        #region Publics
        /// <summary>
        /// Gets the archive settings items.
        /// </summary>
        public ObservableCollection<ArchiveSettingItemViewModel> SettingsItems
        {
            get { return mSettingsItems; }
            set
            {
                mSettingsItems = value;
                OnPropertyChanged(nameof(SettingsItems));
            }
        }
        /// <summary>
        /// Gets the ArchiveSelectionItemViewModel selected index.
        /// </summary>
        public int SelectedIndex { get => mSelectedIndex; set => mSelectedIndex = value; }
        /// <summary>
        /// Gets or sets the settings name.
        /// </summary>
        public string Name
        {
            get { return mName; }
            // This setter raises no PropertyChanged, so a binding sees a new Name only when it
            // reads the property again.
            set
            {
                mName = value;
            }
        }
        /// <summary>
        /// Gets or sets the repo description.
        /// </summary>
        public string Description
        {
            get { return mDescription; }
            set
            {
                mDescription = value;
                OnPropertyChanged(nameof(Description));
            }
        }
        /// <summary>
        /// Gets or sets the repo tags.
        /// </summary>
        public string Tags
        {
            get { return mTags; }
            set
            {
                mTags = value;
                OnPropertyChanged(nameof(Tags));
            }
        }
        /// <summary>
        /// Gets the Archive settings model instance.
        /// </summary>
        public ArchiveSettings Settings { get => mSettings; set => mSettings = value; }
        /// <summary>
        /// Gets or sets the repository page view model.
        /// </summary>
        public RepositoryPageViewModel RepositoryPageViewModel { get => mRepositoryPageViewModel; set => mRepositoryPageViewModel = value; }
        #endregion
        #region Commands
        /// <summary>
        /// Gets the command for loading the settings items.
        /// </summary>
        public ICommand LoadSettingsCommand
        {
            get
            {
                // The command is created on first access and reused after that, so every binding
                // shares one instance.
                return this.mLoadSettingsCommand ?? (this.mLoadSettingsCommand = new RelayCommand((obj) =>
                {
                    // A null parameter makes the command do nothing.
                    if (obj != null)
                    {
                        // This check stops repeated runs from adding duplicates. For example, the
                        // first run takes the count from 0 to 3 and a second run leaves it at 3. A
                        // list that already holds even one item, from any source, is left as it
                        // is.
                        if (this.SettingsItems.Count == 0)
                        {
                            this.SettingsItems.Add(new ArchiveSettingItemViewModel() { SettingsName = "General Settings" });
                            this.SettingsItems.Add(new ArchiveSettingItemViewModel() { SettingsName = "Schedule Settings" });
                            this.SettingsItems.Add(new ArchiveSettingItemViewModel() { SettingsName = "Threshold Settings" });
                        }
                    }
                    return;
                }));
            }
        }

        #endregion
    }
}
