using Core.FileSystem;
using Core.Native;
using System;
using System.Threading.Tasks;

namespace Manager.ViewModel
{
    /// <summary>
    /// Developer page view model that goes through or deletes a folder tree and exposes running counts of removed
    /// files and folders.
    /// </summary>
    public sealed class DeveloperDashboardViewModel : Core.ViewModel.ViewModelBase
    {
        #region members
        private long mDeletedFileCount;
        private long mDeletedFolderCount;
        #endregion
        #region constructors
        public DeveloperDashboardViewModel()
        {          
        }

        #endregion
        #region publics
        /// <summary>
        /// Gets or sets the count indicating how many files were deleted in this operation.
        /// </summary>
        public long DeletedFileCount
        {
            get { return this.mDeletedFileCount; }
            set
            {
                this.mDeletedFileCount = value;
                OnPropertyChanged(nameof(DeletedFileCount));
            }
        }
        /// <summary>
        /// Gets or sets the count indicating how many folders were deleted in this operation.
        /// </summary>
        public long DeletedFolderCount
        {
            get { return this.mDeletedFolderCount; }
            set
            {
                this.mDeletedFolderCount = value;
                OnPropertyChanged(nameof(DeletedFolderCount));
            }
        }
        #endregion
        #region private helpers

        /// <summary>
        /// Goes through the folder pointed to by <paramref name="folderPath"/>, its sub-folders and files, and logs each
        /// one it finds; nothing is changed.
        /// </summary>
        internal Task RunForFolder(string folderPath)
        {
            var fst = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            return fst.TraverseAsync(folderPath, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                delegate (FileSystemInfoCache cache, string relativePath, NameLiteral nameLiteral)
                {
                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "DeveloperDashboardViewModel", nameof(RunForFolder), new string[] { cache.FullName });
                    return Task.FromResult(FileSystemTraversalCallbackResult.Continue);
                }, "*.*");
        }

        /// <summary>
        /// Deletes a folder pointed to by <paramref name="folderPath"/> along with all its sub-folders and files in it.
        /// </summary>
        /// <param name="folderPath">The folder to be deleted.</param>
        internal async Task DeleteFolderAsync(string folderPath)
        {
            // One traversor drives both passes. Files are removed first, then folders, so each
            // folder is empty before its own delete.
            var fst = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            //folder traversal callback
            Task<FileSystemTraversalCallbackResult> callBackResultTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);

            //this is inline callback implementation to delete only files and not folder
            var folderFilesDeleteTask = fst.TraverseAsync(folderPath, FileSystemTraversalOption.Files,
                delegate (FileSystemInfoCache cache, string relativePath, NameLiteral nameLiteral)
                {
                    FileSystemHelper.Delete(cache.FullName);
                    // The counters are cumulative across all calls, including recursive ones, and
                    // are never reset here.
                    this.DeletedFileCount += 1;
                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "DeveloperDashboard", nameof(DeleteFolderAsync), new string[] { cache.FullName });
                    // The same completed task is reused for every file, so the callback never
                    // waits.
                    return callBackResultTask;
                }, "*.*");
            // The file pass must finish before the folder pass starts, or a folder could be
            // removed while its files are still being deleted.
            await folderFilesDeleteTask;

            //inline callback that deletes only directory and it's contained files and sub-folders.
            var folderDeleteTask = fst.TraverseAsync(folderPath, FileSystemTraversalOption.Folders,
                async (cache, path, nameLiteral) =>
                {
                    //handle any sub-folders
                    await DeleteFolderAsync(cache.FullName);

                    //delete folder
                    FileSystemHelper.DeleteDirectory(cache.FullName);
                    // The recursive call deletes the subfolder itself, and the DeleteDirectory
                    // that follows targets it again. Only this folder count increments at this
                    // level.
                    this.DeletedFolderCount += 1;
                    ErrorLogger.GetLogger().WriteLine(Guid.Empty, "DeveloperDashboardViewModel", nameof(DeleteFolderAsync), new string[] { cache.FullName });
                    return FileSystemTraversalCallbackResult.Continue;
                }, "*.*");

            // The root folder is removed last, after both passes have emptied it.
            await folderDeleteTask;

            //delete parent
            FileSystemHelper.DeleteDirectory(folderPath);
        }
        #endregion
    }
}
