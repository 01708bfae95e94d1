/*
 * Edits the product's general settings (the common archive folder, the date format and the native
 * file system API flag) on copies held in fields, and writes them back to Product.GeneralSettings
 * only when the save command runs. The constructor loads the stored values, makes sure the folder
 * exists, then validates the path. Each change made through a property setter marks the form
 * dirty. The folder setter also revalidates, and validation decides CanSubmitForm and
 * ShowHyperLink. Browse and reset both assign through the setters, so these rules hold for them
 * too, and save may rewrite the path before persisting it.
 */
using Core;
using Core.Settings;
using Core.ViewModel;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Windows.Input;
using Manager.Utilities;

namespace Manager.ViewModel
{
    public class SettingsPageViewModel : ViewModelBase
    {
        private string _commonArchiveFolderPath;
        private DateFormatType _dateFormat;
        private bool _useNativeFileSystemApi;
        private bool _isDirty;
        private bool _canSubmitForm;
        private bool _isHyperLinkVisible;
        private bool _isLongFolderSupportSettingsVisible;
        private ICommand _browseFolderCommand;
        private ICommand _settingsCommand;
        private ICommand _resetsettingsCommand;
        public SettingsPageViewModel()
        {
            // A failure to create the folder is logged and construction carries on, so the
            // validation below reports the bad path rather than the page failing to open; a null
            // or empty path makes CreateDirectory throw and lands here.
            try
            {
                _commonArchiveFolderPath = Product.GeneralSettings.CommonArchiveFolderPath;

                if (!Directory.Exists(_commonArchiveFolderPath))
                {
                    Directory.CreateDirectory(_commonArchiveFolderPath);
                }
            }
            catch (Exception ex)
            {

                ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "SettingsPageViewModel", "SettingsPageViewModel-Constructor", ex.Message);
            }

            // Assigning fields rather than properties keeps loading from marking the form dirty.
            _dateFormat = Product.GeneralSettings.DateFormat;
            _useNativeFileSystemApi = Product.GeneralSettings.UseNativeFileSystemApi;
            _isLongFolderSupportSettingsVisible =
                Environment.OSVersion.Version.Major >= 10;

            _isDirty = false;
            // The key is passed explicitly to match the one CallerMemberName supplies from the
            // CommonArchiveFolderPath setter, so both callers write and clear the same error
            // entry.
            IsFormPathValid("CommonArchiveFolderPath");
        }

        public string CommonArchiveFolderPath
        {
            get => _commonArchiveFolderPath;
            set
            {
                // The comparison ignores case, so changing only the letter case, as C:\Archives to
                // c:\archives, neither marks the form dirty nor revalidates.
                if (!string.Equals(_commonArchiveFolderPath, value, StringComparison.InvariantCultureIgnoreCase))
                {
                    IsDirty = true;
                    _commonArchiveFolderPath = value;
                    OnPropertyChanged(nameof(CommonArchiveFolderPath));
                    IsFormPathValid();
                }
            }
        }

        /// <summary>
        /// The first failing check sets the error: empty or whitespace first, then a path that
        /// Path.GetFullPath would rewrite, then a folder that does not exist. A relative path such
        /// as Archives, or C:\Data\..\Archives, differs from its full form and is rejected. Only
        /// the missing-folder case shows the hyperlink; passing removes the entry and hides it.
        /// </summary>
        internal void IsFormPathValid([CallerMemberName]string name = null)
        {
            if (string.IsNullOrWhiteSpace(_commonArchiveFolderPath))
            {
                Errors[name] = new[] { "Folder Path cannot be empty" };
            }
            else if (!string.Equals(
                Path.GetFullPath(_commonArchiveFolderPath), _commonArchiveFolderPath, StringComparison.InvariantCultureIgnoreCase))
            {
                Errors[name] = new[] { "Invalid folder path or unable to access the folder" };
            }
            else if (!Directory.Exists(_commonArchiveFolderPath))
            {
                Errors[name] = new[] { "The folder is unavailable or inaccessible" };
                ShowHyperLink = true;
            }
            else
            {
                Errors.Remove(name);
                ShowHyperLink = false;
            }
            // Submission needs no error under any key, not just this one.
            CanSubmitForm = Errors.Count == 0;

            OnErrorsChanged(name);
        }

        public DateFormatType DateFormat
        {
            get => _dateFormat;
            set
            {
                if (_dateFormat != value)
                {
                    IsDirty = true;
                    _dateFormat = value;
                    OnPropertyChanged(nameof(DateFormat));
                }
            }
        }

        public bool UseNativeFileSystemApi
        {
            get => _useNativeFileSystemApi;
            set
            {
                if (_useNativeFileSystemApi != value)
                {
                    IsDirty = true;
                    _useNativeFileSystemApi = value;
                    OnPropertyChanged(nameof(UseNativeFileSystemApi));
                }
            }
        }

        public bool CanShowLongFolderSupportSettings
        {
            get => _isLongFolderSupportSettingsVisible;
            set
            {
                _isLongFolderSupportSettingsVisible = value;
                OnPropertyChanged(nameof(CanShowLongFolderSupportSettings));
            }
        }

        public bool ShowHyperLink
        {
            get => _isHyperLinkVisible;
            set
            {
                _isHyperLinkVisible = value;
                OnPropertyChanged(nameof(ShowHyperLink));
            }
        }

        public bool IsDirty
        {
            get => _isDirty;
            set
            {
                _isDirty = value;
                OnPropertyChanged(nameof(IsDirty));
            }
        }

        public bool CanSubmitForm
        {
            get => _canSubmitForm;
            set
            {
                _canSubmitForm = value;
                OnPropertyChanged(nameof(CanSubmitForm));
            }
        }

        public ICommand BrowseFolderCommand
        {
            get
            {
                // Created once and cached. The chosen folder goes through the
                // CommonArchiveFolderPath setter, so it is marked dirty and validated; cancelling
                // the dialog leaves the path unchanged.
                _browseFolderCommand = _browseFolderCommand ?? new RelayCommand(
                               obj =>
                               {
                                   FolderBrowserDialog browseFolderPath = new FolderBrowserDialog();
                                   if (browseFolderPath.ShowDialog() == DialogResult.OK)
                                   {
                                       CommonArchiveFolderPath = browseFolderPath.SelectedPath;
                                   }
                               });

                return _browseFolderCommand;
            }
        }

        public ICommand SaveSettingsCommand
        {
            get
            {
                _settingsCommand = _settingsCommand ?? new RelayCommand(
                    SaveSettingsExecuted);
                return _settingsCommand;
            }
        }

        public ICommand ResetSettingsCommand
        {
            get
            {
                // Restores the stored values through the setters, which may set IsDirty and
                // revalidate the path; IsDirty is cleared last so those setters cannot leave it
                // set, and the hyperlink is hidden whatever revalidation decided.
                _resetsettingsCommand = _resetsettingsCommand ?? new RelayCommand(obj =>
                {
                    CommonArchiveFolderPath = Product.GeneralSettings.CommonArchiveFolderPath;
                    DateFormat = Product.GeneralSettings.DateFormat;
                    UseNativeFileSystemApi = Product.GeneralSettings.UseNativeFileSystemApi;
                    ShowHyperLink = false;
                    IsDirty = false;
                });
                return _resetsettingsCommand;
            }
        }
        /// <summary>
        /// Rejects a folder containing Settings\Detail.xml, appends an Archives subfolder when the
        /// path does not already end with that text, checks the final path again, then copies the
        /// three fields into Product.GeneralSettings and saves. D:\Backup becomes
        /// D:\Backup\Archives and is created, while D:\MyArchives is kept because only the string
        /// suffix is tested.
        /// </summary>
        private void SaveSettingsExecuted(object obj)
        {
            if (File.Exists(Path.Combine(_commonArchiveFolderPath, "Settings", "Detail.xml")))
            {
                NotificationBoxHelper.OpenNotification("A repositary path of an archiver job cannot be used as Common Archive Folder path. Provide a different path. ", "Notification");
                return;
            }
            if (!_commonArchiveFolderPath.EndsWith("Archives", StringComparison.InvariantCultureIgnoreCase))
            {
                try
                {
                    string archivesFolderPath = Path.Combine(_commonArchiveFolderPath, "Archives");
                    Directory.CreateDirectory(archivesFolderPath);
                    // The setter revalidates against the new, now existing folder and marks the
                    // form dirty until the save below completes.
                    CommonArchiveFolderPath = archivesFolderPath;
                }
                catch (Exception ex)
                {
                    // If the subfolder cannot be created, the message is shown and logged and
                    // nothing is saved.
                    NotificationBoxHelper.OpenNotification(ex.Message, "Notification");
                    ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "SettingsPageViewModel", "SaveSettingsCommand", ex.Message);
                    return;
                }
            }

            // Repeated because the path may have just become the Archives subfolder.
            if (File.Exists(Path.Combine(_commonArchiveFolderPath, "Settings", "Detail.xml")))
            {
                NotificationBoxHelper.OpenNotification("A repositary path of an archiver job cannot be used as Common Archive Folder path. Provide a different path. ", "Notification");
                return;
            }

            Core.Product.GeneralSettings.CommonArchiveFolderPath = _commonArchiveFolderPath;
            Core.Product.GeneralSettings.DateFormat = _dateFormat;
            Core.Product.GeneralSettings.UseNativeFileSystemApi = _useNativeFileSystemApi;
            Core.Product.GeneralSettings.Save();
            // Reached only after Save returns, so a save that throws leaves the form dirty.
            ShowHyperLink = false;
            IsDirty = false;
        }
    }
}
