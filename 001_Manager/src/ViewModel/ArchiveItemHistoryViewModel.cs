/*
 * Holds one row of an archived item's version history for display, built from a cached file system
 * entry and, optionally, a version record. The constructors read the entry's property lookup once
 * to fill the editor, modification time, size, check-in comment and path. They list only version
 * properties whose HasSameValue flag is false. Opening the row copies the archived content to a
 * uniquely named file in the product temp folder and launches that copy, not the archived file.
 * The version property collection is registered with a lock so WPF bindings can follow changes
 * made on other threads.
 */
using Core;
using Core.Archive;
using Core.FileSystem;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace Manager.ViewModel
{
    public class ArchiveItemHistoryViewModel : ViewModelBase
    {
        private string versionNoField = string.Empty;

        private string modifiedField = string.Empty;
        private string modifiedByField = string.Empty;
        private long sizeField;
        private string commentsField = string.Empty;
        private bool isHeaderField;
        private string associatedFilePathField = string.Empty;
        private ObservableCollection<ArchiveItemProperty> versionPropertiesField;
        private RelayCommand openFileCommand;
        private bool isDocumentLibraryField;
        private bool isGenericListField;
        private object _lockListItemHistoryViewModel = new object();

        public ArchiveItemHistoryViewModel()
        {
            versionPropertiesField = new ObservableCollection<ArchiveItemProperty>();
            // Registers the collection with WPF so bindings can observe it while other threads
            // change it. Those threads must hold _lockListItemHistoryViewModel while doing so.
            BindingOperations.EnableCollectionSynchronization(versionPropertiesField, _lockListItemHistoryViewModel);
        }

        public ArchiveItemHistoryViewModel(FileSystemInfoCache file,
            List<ArchiveItemHistoryProperty> versionPropertyStack,
            IEnumerable<ArchiveFieldCache> fields) : this()
        {
            var fileProps = file.Properties.Result;
            // Only the DocumentLibrary base type counts as a document library. Every other base
            // type sets the generic-list flag, so exactly one of the two flags is true.
            if (file.ContainingList.BaseType == Pelvera.SharePoint.Core.SPBaseType.DocumentLibrary)
            {
                isDocumentLibraryField = true;
                isGenericListField = false;
            }
            else
            {
                isDocumentLibraryField = false;
                isGenericListField = true;
            }

            // A missing Editor entry is shown as "System Account" instead of the null left by the
            // failed lookup.
            if (!fileProps.TryGetValue("Editor", out modifiedByField))
            {
                modifiedByField = "System Account";
            }

            // A Modified value that parses as a date is re-rendered in the current culture's
            // default date and time format. A value that fails to parse is shown as stored. With
            // no Modified entry, the entry's last write time is used.
            if (fileProps.TryGetValue("Modified", out modifiedField))
            {
                DateTime localModifiedDateTime = DateTime.Now;
                if (DateTime.TryParse(modifiedField, out localModifiedDateTime))
                {
                    modifiedField = localModifiedDateTime.ToString();
                }
            }
            else
            {
                modifiedField = file.LastWriteTime.ToString();
            }

            sizeField = file.Length;
            // A missing check-in comment becomes an empty string, so bindings never receive null.
            if (!fileProps.TryGetValue("_CheckinComment", out commentsField))
            {
                commentsField = string.Empty;
            }

            associatedFilePathField = file.FullName;

            // Each listed property's internal name is matched to a field, ignoring case, to get
            // its display name. When no field matches, the display name passed on is null.
            foreach (var versionProperty in versionPropertyStack)
            {
                if (!versionProperty.HasSameValue)
                {
                    var field = fields.FirstOrDefault(a => string.Equals(a.InternalName, versionProperty.PropertyName, StringComparison.InvariantCultureIgnoreCase));
                    this.VersionProperties.Add(new ArchiveItemProperty(field?.DisplayName, versionProperty.CurrentValue, string.Empty));
                }
            }
        }

        /// <summary>
        /// The chained constructor fills everything else first, so the version label is the only
        /// value added here.
        /// </summary>
        public ArchiveItemHistoryViewModel(FileSystemInfoVersion version,
            List<ArchiveItemHistoryProperty> versionPropertyStack,
            IEnumerable<ArchiveFieldCache> fields) : this(version.File, versionPropertyStack, fields)
        {
            versionNoField = version.VersionLabel;
        }

        #region Properties

        public string VersionNo
        {
            get
            {
                return this.versionNoField;
            }
            set
            {
                this.versionNoField = value;
                this.OnPropertyChanged("VersionNo");
            }
        }

        public string Modified
        {
            get
            {
                return this.modifiedField;
            }
            set
            {
                this.modifiedField = value;
                this.OnPropertyChanged("Modified");
            }
        }

        public string ModifiedBy
        {
            get
            {
                return this.modifiedByField;
            }
            set
            {
                this.modifiedByField = value;
                this.OnPropertyChanged("ModifiedBy");
            }
        }

        public long Size
        {
            get
            {
                return this.sizeField;
            }
            set
            {
                this.sizeField = value;
                this.OnPropertyChanged("Size");
            }
        }

        public string Comments
        {
            get
            {
                return this.commentsField;
            }
            set
            {
                this.commentsField = value;
                this.OnPropertyChanged("Comments");
            }
        }

        public bool IsHeader
        {
            get
            {
                return this.isHeaderField;
            }
            set
            {
                this.isHeaderField = value;
                this.OnPropertyChanged("IsHeader");
            }
        }

        public string AssociatedFilePath
        {
            get
            {
                return this.associatedFilePathField;
            }
            set
            {
                this.associatedFilePathField = value;
                this.OnPropertyChanged("AssociatedFilePath");
            }
        }

        public ObservableCollection<ArchiveItemProperty> VersionProperties
        {
            get
            {
                return this.versionPropertiesField;
            }
            set
            {
                this.versionPropertiesField = value;
                this.OnPropertyChanged("VersionProperties");
            }
        }

        public bool IsDocumentLibrary
        {
            get
            {
                return isDocumentLibraryField;
            }
            set
            {
                this.isDocumentLibraryField = value;
                OnPropertyChanged("IsDocumentLibrary");
            }
        }

        public bool IsGenericList
        {
            get
            {
                return this.isGenericListField;
            }
            set
            {
                this.isGenericListField = value;
                this.OnPropertyChanged("IsGenericList");
            }
        }

        /// <summary>
        /// Created on first access and reused afterwards. Running it copies the archived file to
        /// the temp folder and starts a process on the copy with the Open verb. An empty path from
        /// a failed copy makes it return without opening anything.
        /// </summary>
        public ICommand OpenFileCommand
        {
            get
            {
                if (this.openFileCommand == null)
                {
                    this.openFileCommand = new RelayCommand(async (obj) =>
                    {
                        string tempFileActualPath = await CopyArchivedContentToTempFolder();
                        if (string.IsNullOrEmpty(tempFileActualPath))
                        {
                            return;
                        }

                        Process OpenFileProcess = new Process();
                        OpenFileProcess.StartInfo.FileName = tempFileActualPath;
                        OpenFileProcess.StartInfo.Verb = "Open";
                        OpenFileProcess.Start();
                    });
                }
                return this.openFileCommand;
            }
        }

        #endregion

        /// <summary>
        /// Returns the path of a fresh copy of AssociatedFilePath. If any step throws, it logs the
        /// error and returns an empty string.
        /// </summary>
        private async Task<string> CopyArchivedContentToTempFolder()
        {
            try
            {
                var fileSystemHandler = FileSystemHandler.CreateHandler();
                // Cuts the path at the last ".v" to get the original name. For example,
                // C:\a\report.docx.v3 gives C:\a\report.docx, name report.docx and extension
                // .docx. A path without ".v" makes Substring throw, and the catch turns that into
                // an empty result.
                var fileName = this.AssociatedFilePath.Substring(0, this.AssociatedFilePath.LastIndexOf(".v"));
                var fileOnlyName = Path.GetFileName(fileName);
                var fileExtension = System.IO.Path.GetExtension(fileName);

                // With version label 3.0, the example becomes report.docx_3.0_<new guid>.docx. The
                // guid keeps repeated opens of one version from colliding. Asterisks are removed
                // before the name is joined to the temp folder.
                var tempFileName = string.Format("{0}_{1}_{2}{3}", fileOnlyName, this.VersionNo, Guid.NewGuid(), fileExtension);
                string tempFileActualPath = System.IO.Path.Combine(Product.TempFolder, tempFileName.Replace("*", ""));
                // Any file already at that path is removed, so CreateFile starts from an empty
                // file.
                if (System.IO.File.Exists(tempFileActualPath))
                {
                    System.IO.File.Delete(tempFileActualPath);
                }

                // The using declarations also dispose both streams when the method exits,
                // including when it throws.
                using var sourceFileStream = fileSystemHandler.OpenFile(AssociatedFilePath);
                using var destinationFileStream = fileSystemHandler.CreateFile(tempFileActualPath);

                await sourceFileStream.CopyToAsync(destinationFileStream);
                // The destination is flushed and closed before the path is returned, so the
                // launched application reads complete content.
                await destinationFileStream.FlushAsync();
                destinationFileStream.Close();
                await sourceFileStream.FlushAsync();
                sourceFileStream.Close();
                return tempFileActualPath;
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, with an empty Guid; the caller sees just
                // an empty string.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveItemHistoryViewModel), nameof(CopyArchivedContentToTempFolder), ex.Message);
            }

            return string.Empty;
        }

    }
}
