/*
 * Drives an export dialog that copies archived content into a chosen folder. The caller supplies
 * either an archive detail view, whose current item becomes a single export, or a snapshot, whose
 * folders are each exported in turn. The export command builds ExportSettings for the item and
 * runs ExportHandler, which reports progress back through a status callback. The target folder
 * defaults to a folder under the common documents directory, is validated on each change, and is
 * opened in the shell once the export finishes. Progress, loader and option visibility, and errors
 * are exposed as notifying properties for binding.
 */
using Core.Archive.Models;
using Core.Export;
using Core.Export.Model;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using Manager.Model;
using Core;
using Core.FileSystem;
using Manager.Dialogs;

namespace Manager.ViewModel
{
    public class ExportWindowViewModel : ViewModelBase
    {
        private bool _canSubmitForm;
        private ICommand _folderBrowseCommand;
        private ICommand _exportCommand;
        /// <summary>
        /// Exports default to writing metadata for each file.
        /// </summary>
        private bool _createMetadataForEachFile = true, _isListEnable = true;
        /// <summary>
        /// Running total of the sizes reported by the export callbacks. It is never reset, so
        /// repeated exports in one window keep adding to it.
        /// </summary>
        private long _size=0;
        private bool _isExportLoaderVisible;
        #region Private Members
        /// <summary>
        /// The non-default constructors each set one of archiveEvent and archiveList. With the
        /// default constructor both stay null, and an export then only reports success.
        /// </summary>
        private ArchiveSnap archiveEvent;
        private bool isTeam;
        private string exportLabel;
        private ArchiveDetailViewModel archiveList;
        private string targetPath;
        private string statusMessage = string.Empty;
        protected readonly FileSystemHandler FileSystem;
        private bool exportOptionsVisible = true;

        #endregion

        #region Constructor
        /// <summary>
        /// Both other constructors chain here, so every instance starts with the default folder
        /// selected and created if it is absent.
        /// </summary>
        public ExportWindowViewModel()
        {
            FileSystem =  FileSystemHandler.CreateHandler();
            TargetExportFolderPath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments),
                "Dockit Archiver",
                "Exports");

            if (!FileSystem.Exists(TargetExportFolderPath))
            {
                FileSystem.CreateDirectory(TargetExportFolderPath);
            }
        }

        public ExportWindowViewModel(ArchiveDetailViewModel archivedetailViewModel, String exportLabel)
            : this()
        {
            this.exportLabel = exportLabel;
            this.archiveList = archivedetailViewModel;
        }

        public ExportWindowViewModel(ArchiveSnap snap, String exportLabel)
            : this()
        {
            this.exportLabel = exportLabel;
            this.archiveEvent = snap;
        }
        #endregion
        #region Public Members
        public ICommand BrowseFolderCommand
        {
            get
            {
                return this._folderBrowseCommand ?? (this._folderBrowseCommand = new  RelayCommand(obj =>
                    {
                        FolderBrowserDialog folderBrowser = new FolderBrowserDialog();

                        var result = folderBrowser.ShowDialog();

                        // Only a confirmed dialog changes the path; the setter then validates the
                        // new folder.
                        if (result == DialogResult.OK)
                        {
                            this.TargetExportFolderPath = folderBrowser.SelectedPath;
                        }
                    }));
            }
        }
        public ICommand ExportCommand
        {
            get
            {
                return _exportCommand ?? (_exportCommand  = new  RelayCommand(async obj =>
                    {
                       
                       // A command parameter that is not an ExportDialog arrives as null. The
                       // export still runs, and only the window close is skipped.
                       await this.ExportContentsAsync(obj as ExportDialog);

                    }));
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Does nothing, and shows no message, when the target folder is blank or missing. The
        /// archive item takes precedence over the snapshot when both are set.
        /// </summary>
        private async Task ExportContentsAsync(ExportDialog dialog)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(this.TargetExportFolderPath) && this.FileSystem.Exists(this.TargetExportFolderPath))
                {
                    this.ExportOptionsVisibility = false;
                    this.ExportLoaderVisibility = true;
                    this.StatusMessage = "Exporting, please wait. . .";
                    if (archiveList != null)
                    {
                        ExportSettings settings = null;

                        // IsTeam decides between team/channel and web/list settings; a null result
                        // from either loader ends the export with an error instead of running the
                        // handler on null settings.
                        if (IsTeam)
                        {
                            settings = await LoadTeamExportSettings();
                        }
                        else
                        {
                            settings = await LoadArchiveExportSettings();
                        }

                        if (settings == null)
                            throw new InvalidOperationException("Unable to read the export settings of the selected item.");
                        await new ExportHandler(settings, UpdateExportStatusAsync).ExecuteAsync();
                    }
                    else
                    {
                        if (archiveEvent != null)
                        {
                            await EnumerateSnapAsync();
                        }
                    }

                    // This runs even when neither an archive item nor a snapshot was set.
                    StatusMessage = "Exported Successfully";
                    this.ExportLoaderVisibility = false;
                    this.ExportOptionsVisibility = false;
                    this.CloseWindow(dialog);
                    // Opens the target folder through the shell after the dialog has closed. The
                    // export options stay hidden afterwards.
                    Process.Start(TargetExportFolderPath);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ExportWindowViewModel), nameof(ExportContentsAsync), ex.Message);
                // The loader goes and the error takes the place of the waiting message.
                this.ExportLoaderVisibility = false;
                this.StatusMessage = "Export failed. " + ex.Message;
            }

        }

        /// <summary>
        /// No step awaits, so this completes synchronously. A folder whose name matches the team
        /// ID, ignoring case, is a team export. A folder whose name, with '_' swapped for ':',
        /// matches the channel ID is a channel export; for example, 'a_b' is compared as 'a:b'. Any
        /// other folder leaves Type at its default, and a file exports as messages. An exception,
        /// such as a missing current item, is logged and null is returned, which the caller turns
        /// into a failure.
        /// </summary>
        private async Task<ExportSettings> LoadTeamExportSettings()
        {
            try
            {
                var target = this.archiveList.CurrentItem;

                var settings = new ExportSettings()
                {
                    TeamConfigPath = target?.ArchiveTeam?.ElementFolderPath,
                    ChannelConfigPath = target?.ArchiveChannel?.ElementFolderPath,
                    TargetPath = this.TargetExportFolderPath,
                    AbsolutePath = target.ItemCache.FullName,
                    CreateMetadataForEachFile = this.CreateMetadataForEachFile,
                };
                this.StatusMessage = "Exporting, please wait...";

                if (target.ItemCache.IsDirectory)
                {
                    if (string.Equals(target.ItemCache.Name, target.ArchiveTeam?.ID.ToString(), StringComparison.InvariantCultureIgnoreCase))
                    {
                        settings.Type = ExportType.Team;
                    }
                    else if (string.Equals(target.ItemCache.Name.Replace('_', ':'), target.ArchiveChannel?.Id.ToString(), StringComparison.InvariantCultureIgnoreCase))
                    {
                        settings.Type = ExportType.Channel;
                    }
                }
                else
                {
                    settings.Type = ExportType.Messages;
                }

                return settings;

            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ExportWindowViewModel), nameof(LoadTeamExportSettings), ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Classifies the current item for web and list archives. A folder named with a GUID is a
        /// web or list export when that GUID equals the element's ID; a null element never matches,
        /// and a GUID matching neither leaves Type unset. A folder with any other name is a plain
        /// folder. Failures are logged and yield null.
        /// </summary>
        private async Task<ExportSettings> LoadArchiveExportSettings()
        {
            try
            {
                var target = this.archiveList.CurrentItem;
                var itemId = Guid.Empty;

                var settings = new ExportSettings()
                {
                    ListConfigPath = target?.ArchiveList?.ElementFolderPath,
                    WebConfigPath = target?.ArchiveWeb?.ElementFolderPath,
                    TargetPath = this.TargetExportFolderPath,
                    AbsolutePath = target.ItemCache.FullName,
                    CreateMetadataForEachFile = this.CreateMetadataForEachFile
                };
                this.StatusMessage = "Exporting, please wait...";

                if (target.ItemCache.IsDirectory)
                {
                    if (Guid.TryParse(target.ItemCache.Name, out itemId))
                    {
                        if (itemId.Equals(target.ArchiveWeb?.ID))
                        {
                            settings.Type = ExportType.Web;
                        }
                        else if (itemId.Equals(target.ArchiveList?.ID))
                        {
                            settings.Type = ExportType.List;
                        }
                    }
                    else
                    {
                        settings.Type = ExportType.Folder;
                    }
                }
                else
                {
                    // A file is a list item when its name, with '.metadata' removed, parses as a
                    // number that prints back in the same eight-digit zero-padded form. For
                    // example, '00000042.metadata' gives 42, which formats as '00000042', so the
                    // file is a ListItem. '42.metadata' gives '42' against '00000042', so it is a
                    // File, as is 'report.docx', which does not parse.
                    int itemNumber = 0;
                    string itemName = target.ItemCache.Name.Replace(".metadata", "");
                    if (int.TryParse(itemName, out itemNumber) && string.Equals(itemName, string.Format("{0:00000000}", itemNumber), StringComparison.InvariantCultureIgnoreCase))
                    {
                        settings.Type = ExportType.ListItem;
                    }
                    else
                    {
                        settings.Type = ExportType.File;
                    }
                }

                return settings;
            }
            catch(Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ExportWindowViewModel), nameof(LoadArchiveExportSettings), ex.Message);
            }
            return null;
        }

        /// <summary>
        /// The traversal calls OnTraverseFiles for each folder it visits under the snapshot folder.
        /// Errors are logged here and not rethrown, so the caller still reports success.
        /// </summary>
        private async Task EnumerateSnapAsync()
        {
            try
            {
                // Every web folder of the snapshot is exported through OnTraverseFiles, one
                // export per web.
                var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);

                await traversor.TraverseAsync(archiveEvent.SnapFolderPath,
                       FileSystemTraversalOption.Folders,
                       OnTraverseFiles,
                       "*.*");
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ExportWindowViewModel), nameof(EnumerateSnapAsync), ex.Message);
            }

        }

        private void CloseWindow(Window window)
        {
            if (window != null)
            {
                window.Close();
            }
        }

        /// <summary>
        /// Records at most one error per property in the base Errors map and clears it when the
        /// path passes. The path must be non-blank, must already equal its own full form ignoring
        /// case (so a relative path such as 'Exports' fails), and must name an existing directory.
        /// CanSubmitForm becomes true only when no property has errors, and ErrorsChanged is then
        /// raised for this property.
        /// </summary>
        private void ValidateProperty([CallerMemberName] string propertyName = null)
        {
            if (string.IsNullOrWhiteSpace(this.targetPath))
            {
                this.Errors[propertyName] = new string[] { "Folder Path cannot be empty" };
            }
            else if (!string.Equals(Path.GetFullPath(this.targetPath), this.targetPath, StringComparison.InvariantCultureIgnoreCase))
            {
                this.Errors[propertyName] = new string[] { "Invalid folder path or unable to access the folder" };
            }
            else if (!Directory.Exists(this.targetPath))
            {
                this.Errors[propertyName] = new string[] { "The folder is unavailable or inaccessible" };
            }
            else
            {
                this.Errors.Remove(propertyName);
            }

            CanSubmitForm = this.Errors.Count == 0;
            this.RaiseErrorsChanged(propertyName);
        }

        #endregion

        #region Public Properties
        public string TargetExportFolderPath
        {
            get
            {
                return this.targetPath;

            }
            set
            {
                // The comparison ignores case, so a change in letter case alone neither stores the
                // new value nor revalidates.
                if (!string.Equals(this.targetPath, value, StringComparison.InvariantCultureIgnoreCase))
                {
                    this.targetPath = value;
                    NotifyPropertyChanged(nameof(TargetExportFolderPath));

                    this.ValidateProperty(nameof(TargetExportFolderPath));
                }
            }
        }
        public bool CanSubmitForm
        {
            get
            {
                return _canSubmitForm;
            }
            set
            {
                _canSubmitForm = value;
                this.NotifyPropertyChanged(nameof(CanSubmitForm));
            }
        }

        public bool CreateMetadataForEachFile
        {
            get { return _createMetadataForEachFile; }
            set { _createMetadataForEachFile = value; NotifyPropertyChanged(nameof(CreateMetadataForEachFile)); }
        }


       
        public bool IsListEnable
        {
            get { return _isListEnable; }
            set
            {
                _isListEnable = value; NotifyPropertyChanged(nameof(IsListEnable));
            }
        }

        public bool IsTeam
        {
            get { return this.isTeam; }
            set { this.isTeam = value; NotifyPropertyChanged(nameof(IsTeam)); }
        }

        public string StatusMessage
        {
            get { return statusMessage; }
            set
            {
                statusMessage = value; NotifyPropertyChanged(nameof(StatusMessage));
            }
        }
        public bool ExportLoaderVisibility
        {
            get { return _isExportLoaderVisible; }
            set
            {
                _isExportLoaderVisible = value;
                // set property changed
                NotifyPropertyChanged(nameof(ExportLoaderVisibility));
            }
        }
        public string ExportLabel
        {
            get { return exportLabel; }
            set { exportLabel = value; NotifyPropertyChanged(nameof(ExportLabel)); }
        }
        public long ExportSize { get { return _size; } set { _size = value; NotifyPropertyChanged(nameof(ExportSize)); } }

        public bool ExportOptionsVisibility { get { return exportOptionsVisible; } set
            {
                exportOptionsVisible = value;
                NotifyPropertyChanged(nameof(ExportOptionsVisibility));
            }
        }
 
        #endregion 

        #region Private Methods
        /// <summary>
        /// Status callback handed to ExportHandler. Each call replaces the message and adds the
        /// reported size to ExportSize. Task.Delay(0) completes at once, so the body runs
        /// synchronously.
        /// </summary>
        private async Task UpdateExportStatusAsync(string status, long size)
        {
            await Task.Delay(0);
            this.StatusMessage = status;
            ExportSize += size;
        }

        /// <summary>
        /// Exports the visited folder as a web, reading its settings from a sibling file named
        /// after the folder plus '.config' (folder X uses X.config), with no list config. The
        /// lambda does the same as UpdateExportStatusAsync. Its parameter hides the StatusMessage
        /// property, hence the this. qualifier.
        /// </summary>
        private async Task<FileSystemTraversalCallbackResult> OnTraverseFiles(FileSystemInfoCache SourceInfo, String relativeAddress, NameLiteral nameLiteral)
        {
            var settings = new ExportSettings()
            {
                ListConfigPath = "",
                WebConfigPath = SourceInfo.FullName + ".config",
                TargetPath = this.TargetExportFolderPath,
                AbsolutePath = SourceInfo.FullName,
                CreateMetadataForEachFile = this.CreateMetadataForEachFile,
                Type = ExportType.Web
            };

            Func<string, long, Task> status = async (StatusMessage, size) =>
                {
                    await Task.Delay(0);
                    this.StatusMessage = StatusMessage;
                    ExportSize += size;
                };

            await new ExportHandler(settings, status).ExecuteAsync();

            // Continue lets the traversal go on to the next folder after each export.
            return FileSystemTraversalCallbackResult.Continue;
        }
        #endregion
    }
}
