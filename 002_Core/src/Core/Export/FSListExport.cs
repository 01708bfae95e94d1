using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Core.Archive;
using Core.FileSystem;
using Core.FileWriter;

namespace Core.Export {
    /// <summary>
    /// Handles Export of List
    /// </summary>
    public class FSListExport : FSObjectBase {
        /// <summary>
        /// It will be used to handle creation of metadata file per source list.
        /// </summary>
        internal MetadataFileWriter MetadataWriter;
        private XlsxFile _xlsxFile;
        /// <summary>
        /// It will have reference of the client
        /// 
        /// </summary>
        private readonly ExportClient _client;
        /// <summary>
        /// It will store the information about Archive List.
        /// </summary>
        private readonly Core.Archive.ArchiveListCache _archiveList;
        /// <summary>
        /// It will hold the reference of the FileSystem Handler
        /// </summary>
        protected readonly FileSystemHandler FileHandler2;
        /// <summary>
        /// We need to store the source path to export the metadata properly.
        /// Example : Path /sites/library/foldername and the destination path would be folder
        ///Then , While exporting the metadata we need take out the source path and differentiate the destination path
        /// </summary>
        private readonly string _listfolderpath;
        /// <summary>
        /// We need to store the source path to export the metadata properly.
        /// Example : Path /sites/library/foldername and the destination path would be folder.
        /// Then , While exporting the metadata we need take out the source path and differentiate the destination path
        /// </summary>
        private readonly string _sourcePath;
        /// <summary>
        /// Initializes a new instance of the <see cref="FSListExport"/> class.
        /// </summary>
        /// <param name="client">Export client object.</param>
        /// <param name="archiveList">It will hold the information about the List/Library</param>
        /// <param name="sourcePath">Source Path of the Folder</param>
        /// <param name="listFolderPath">Folder Path where list need to be export</param>
        public FSListExport(ExportClient client, Core.Archive.ArchiveListCache archiveList, string sourcePath, string listFolderPath) : base(client) {
            _client = client;
            _archiveList = archiveList;
            _listfolderpath = listFolderPath;
            _sourcePath = sourcePath;

            FileHandler2 = FileSystemHandler.CreateHandler();
        }

        /// <summary>
        /// Constructor for FSListExport 
        /// </summary>
        /// <param name="client">SP Export Client</param>
        /// <param name="archiveList">Archive List Cache</param>
        /// <param name="listFolderPath">It should be complete address.</param>
        public FSListExport(ExportClient client, Core.Archive.ArchiveListCache archiveList, string listFolderPath) 
            : base(client) {
            _client = client;
            _archiveList = archiveList;
            _listfolderpath = listFolderPath;
        }

        /// <summary>
        /// Executes the Export Asynchronous method
        /// </summary>
        /// <returns> </returns>
        internal async Task ExecuteAsync() {
            try {
                Task task = _client.Traversor.TraverseAsync(_archiveList,
                                                         FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                                                         async (sourceinfo, relativeAddress, nameLiteral) => {

                                                             //  We need to replace string due to exporting the Metadata.
                                                             relativeAddress = relativeAddress.Replace("/", "\\");

                                                             //  1. Name of Archive List 
                                                             string _archiveListName = sourceinfo.ArchiveEntity.Name;
                                                             // A crafted relative path or name could send output
                                                             // outside the export folder, so rooted paths, drive
                                                             // colons, ".." segments, and names holding
                                                             // separators or dot names are logged and skipped.
                                                             // Returning Continue keeps the traversal going for
                                                             // the remaining items.
                                                             if (!IsRelativeWithinBase(relativeAddress) || !IsSingleName(_archiveListName) || !IsSingleName(sourceinfo.Name)) {
                                                                 Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListExport", "ExecuteAsync",
                                                                     new[] { $"Skipped item with invalid local path: {relativeAddress}" });
                                                                 return FileSystemTraversalCallbackResult.Continue;
                                                             }
                                                             // This path sits under the source path, but the
                                                             // folder path below sits under the list folder path.
                                                             // For a file, both are given to the exporter, so its
                                                             // local location and its metadata row can differ.
                                                             string _LocalDestinationDetails = Path.Combine(_sourcePath, relativeAddress, sourceinfo.Name);
                                                             // For :: Library
                                                             if (sourceinfo.ContainingList.BaseType == Pelvera.SharePoint.Core.SPBaseType.DocumentLibrary) {
                                                                 // For a document library, the archive entity name is
                                                                 // used as the last local segment. For example,
                                                                 // "Docs\A" and "Report" under list folder
                                                                 // "C:\Out\Lib" give "C:\Out\Lib\Docs\A\Report".
                                                                 string _localFolderInfo = Path.Combine(_listfolderpath, relativeAddress, _archiveListName);
                                                                 //  item is a folder
                                                                 if (sourceinfo.IsDirectory) {
                                                                     // The folder is created before its contents are
                                                                     // exported, so nested writes have a parent
                                                                     // directory.
                                                                     FileHandler2.CreateDirectory(_localFolderInfo);

                                                                     FSFolderExport ObjFSFolderExport = null;

                                                                     //For :: Each File Metadata
                                                                     if (_client.Handler.ExportSettings.CreateMetadataForEachFile) {
                                                                         ObjFSFolderExport = new FSFolderExport(_client, sourceinfo, _localFolderInfo);
                                                                     }
                                                                     //For :: Consolidated Metadata
                                                                     else {
                                                                         ObjFSFolderExport = new FSFolderExport(MetadataWriter, _client, sourceinfo, _localFolderInfo);
                                                                     }

                                                                     await ObjFSFolderExport.ExportFolderContents();
                                                                 } else {
                                                                     //item is a file
                                                                     FSFileExport ObjFSFileExport = null;

                                                                     //For :: Each File Metadata
                                                                     if (_client.Handler.ExportSettings.CreateMetadataForEachFile) {
                                                                         ObjFSFileExport = new FSFileExport(_client, sourceinfo, _LocalDestinationDetails, _localFolderInfo);
                                                                     }
                                                                     //For :: Consolidated Metadata
                                                                     else {
                                                                         ObjFSFileExport = new FSFileExport(MetadataWriter, _client, sourceinfo, _LocalDestinationDetails, _localFolderInfo);
                                                                     }

                                                                     await ObjFSFileExport.RunFileExportAsync();
                                                                 }
                                                             } else {
                                                                 // List items take their local name from the "Title"
                                                                 // property rather than the entity name.
                                                                 Dictionary<string, string> _sourceProperty = await sourceinfo.Properties;
                                                                 string _Title = string.Empty;
                                                                 // When "Title" is absent, TryGetValue sets the value
                                                                 // to null; it is taken as empty, so Path.Combine
                                                                 // omits the segment and the item maps onto its
                                                                 // parent folder.
                                                                 _sourceProperty.TryGetValue("Title", out _Title);
                                                                 _Title = _Title ?? string.Empty;
                                                                 if (!IsSingleName(_Title)) {
                                                                     Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListExport", "ExecuteAsync",
                                                                         new[] { $"Skipped item with invalid local path: {_Title}" });
                                                                     return FileSystemTraversalCallbackResult.Continue;
                                                                 }
                                                                 string _localFolderInfo = Path.Combine(_listfolderpath, relativeAddress, _Title);
                                                                 //  item is a folder
                                                                 if (sourceinfo.IsDirectory) {
                                                                     FileHandler2.CreateDirectory(_localFolderInfo);

                                                                     FSFolderExport ObjFSFolderExport = null;

                                                                     //For :: Each File Metadata
                                                                     if (_client.Handler.ExportSettings.CreateMetadataForEachFile) {
                                                                         ObjFSFolderExport = new FSFolderExport(_client, sourceinfo, _localFolderInfo);
                                                                     }
                                                                     //For :: Consolidated Metadata
                                                                     else {
                                                                         ObjFSFolderExport = new FSFolderExport(MetadataWriter, _client, sourceinfo, _localFolderInfo);
                                                                     }

                                                                     // List folders run their own traversal, while
                                                                     // library folders export their contents. The two
                                                                     // branches differ on purpose.
                                                                     await ObjFSFolderExport.RunTraversal();
                                                                 } else {
                                                                     //item is a file
                                                                     FSListItemExport ObjListItemExport = new FSListItemExport(MetadataWriter, _client, sourceinfo, _localFolderInfo, _Title);
                                                                     await ObjListItemExport.RunExportAsync();
                                                                 }
                                                             }

                                                             return FileSystemTraversalCallbackResult.Continue;
                                                         },
                                                         "*.*");
                // The callback returns Continue on every path, so one bad item does not end the
                // traversal. Exceptions in the traversal are caught below and only logged, so
                // ExecuteAsync never throws.
                await task;
            } catch (Exception genericException) {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListExport", "ExecuteAsync",
                    new[] { genericException.Message });
            }
        }

        /// <summary>
        /// Execute Metadata operation asynchronous
        /// </summary>
        internal async Task ExecuteMetaDataOperationAsync() {
            try {
                // Display names become the column headers after the two fixed columns. Columns are
                // written in this order, so row values must follow it.
                IEnumerable<string> objArchiveFileds = (await this._archiveList.Fields).Select(c => c.DisplayName).ToList();

                //  Code to hold the Metadata Column Name
                List<string> LSTOFFIELDS = new List<string>();
                //  We need this two field as default.
                LSTOFFIELDS.Add("Source Path");
                LSTOFFIELDS.Add("Destination Path");
                LSTOFFIELDS.AddRange(objArchiveFileds);

                //  Specifies Path of Metadata file and its name      
                string _localXlsxFileName = Path.Combine(Product.TempFolder, $"{IdSequence.IdGenerator.NextId()}.xlsx");
                this._xlsxFile = new XlsxFile(_localXlsxFileName);

                MetadataWriter = MetadataFileWriter.CreateInstance(_localXlsxFileName,
                    ".xlsx", this._xlsxFile, FSObjectBase.GetValidName(this._archiveList.Title));
                // DestinationFilePath is static on FSObjectBase, so it is shared by all instances.
                // The last list prepared sets where every later move goes. For example,
                // "C:\Out\Lib" gives "C:\Out\Lib.xlsx".
                FSObjectBase.DestinationFilePath = _listfolderpath + this.MetadataWriter.FileExtension;

                // The document must be created before the headers are written.
                MetadataWriter.CreateDocument();
                MetadataWriter.OnBeforeSave();
                MetadataWriter.WriteColumns(LSTOFFIELDS);
            } catch (Exception genericException) {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSListExport", "ExecuteMetaDataOperationAsync",
                    new[] { genericException.Message });
            }
        }

        private static bool IsRelativeWithinBase(string relativePath) {
            // An empty path means the item is at the list root, which is allowed.
            if (string.IsNullOrEmpty(relativePath)) return true;
            if (Path.IsPathRooted(relativePath) || relativePath.IndexOf(':') >= 0) return false;
            // Both separators are checked, because the caller has already converted slashes but
            // this check does not rely on that.
            return relativePath.Split('\\', '/').All(segment => segment != "..");
        }

        private static bool IsSingleName(string name) {
            // An empty name is accepted, so callers must treat it as adding no segment.
            if (string.IsNullOrEmpty(name)) return true;
            // A single name must not add or climb a directory level, and must not name a drive.
            return name.IndexOfAny(new[] { '\\', '/', ':' }) < 0 && name != "." && name != "..";
        }

        /// <summary>
        /// Call this only after ExecuteMetaDataOperationAsync and after all exports have finished.
        /// Otherwise MetadataWriter is null, and the move fails and is only logged.
        /// </summary>
        internal void MoveMetadataFile2() {
            try {
                // The document is finished and saved before the move, so the moved file is
                // complete and no longer locked.
                this.MetadataWriter?.FinalizeDocument();
                this._xlsxFile?.SaveAndClose();
                // File.Move fails if the target exists, so an earlier sheet is deleted first and
                // replaced.
                if (System.IO.File.Exists(FSObjectBase.DestinationFilePath))
                    System.IO.File.Delete(FSObjectBase.DestinationFilePath);
                // Both paths are trimmed because surrounding spaces would make the paths differ
                // from the files on disk.
                System.IO.File.Move(MetadataWriter.FilePath.Trim(), FSObjectBase.DestinationFilePath.Trim());
            } catch (Exception _genericException) {

                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport",
                                        "MoveMetadataFile", new[] { _genericException.Message });
            }
        }
    }
}
