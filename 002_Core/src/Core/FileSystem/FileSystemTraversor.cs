/*
 * Walks a folder tree, or handles a single file, and hands each file and folder to the caller's
 * async callback. With each item it passes the item's address relative to the start folder and a
 * NameLiteral that records whether the name passes the validator's rules. The constructor picks
 * one of three nested IDirectoryTraverser strategies. TraverseAsync checks the path, handles a
 * single file itself and passes directories to that strategy, which recurses through its own
 * TraverseDirectoryAsync. The web/list and team/channel strategies also turn .metadata files into
 * stubs and read .config folders into the four shared protected cache fields, raising
 * ArchiveFileFound or TeamArchiveFileFound as they go.
 */
using Core.Archive;
using Core.Archive.Teams;
using Diagnostics2;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace Core.FileSystem
{
    /// <summary>
    /// Use this FileSystemTraversor to traverse the file system inside a container folder.
    /// The container folder will be traversed recursively and each file and folder is passed
    /// to the traversor callback (Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>>)
    /// </summary>
    public abstract class FileSystemTraversor
    {
        /// <summary>
        /// Current web context. It is set by the element overload of TraverseAsync, by a web config
        /// folder found during traversal, or through CurrentWeb. It is passed as the parent when a
        /// list config folder is loaded.
        /// </summary>
        protected ArchiveWebCache WebCache;
        /// <summary>
        /// Current list context. The element overload sets it for a list and clears it for a web,
        /// and a web config folder found during traversal also clears it.
        /// </summary>
        protected ArchiveListCache ListCache;
        /// <summary>
        /// Current team context. It is passed as the parent when a channel config folder is loaded,
        /// and a web config folder in the web/list strategy clears it.
        /// </summary>
        protected ArchiveTeamCache TeamCache;
        /// <summary>
        /// Current channel context. It is cleared whenever a new team or web becomes current.
        /// </summary>
        protected ArchiveChannelCache ChannelCache;
        /// <summary>
        /// Created fresh for each instance. It tags the warnings and errors logged by
        /// TraverseAsync, while the nested traversers log with Guid.Empty.
        /// </summary>
        protected readonly Guid OperationId;
        /// <summary>
        /// Comes from the constructor's isLogFileInfo flag and is passed to CreateStubFileAsync for
        /// every metadata file turned into a stub.
        /// </summary>
        protected readonly bool StubsEnabled;

        /// <summary>
        /// Strategy chosen once in the constructor. It holds a back reference to this instance so
        /// it can enumerate through the abstract members and update the shared cache fields.
        /// </summary>
        private readonly IDirectoryTraverser traversor;
        private string teamsFolderPath;

        /// <summary>
        /// Subclasses supply the storage access. For a path, TraverseAsync tests IsFile before
        /// IsDirectory.
        /// </summary>
        public abstract bool IsFile(string path);

        public abstract bool IsDirectory(string path);

        /// <summary>
        /// The traversal reads IsSystemFile, IsDirectory, Name and FullName from the caches these
        /// return.
        /// </summary>
        public abstract FileSystemInfoCache CreateFileCache(string path);

        public abstract FileSystemInfoCache CreateDirectoryCache(string path);

        /// <summary>
        /// The nested traversers call this with the caller's search pattern for real files and with
        /// fixed patterns for metadata files.
        /// </summary>
        public abstract IEnumerable<FileSystemInfoCache> EnumerateFiles(string path, string searchPattern = "*.*");

        /// <summary>
        /// The nested traversers call this with *.* for subfolders and *.config for config folders,
        /// so the caller's search pattern never filters folders.
        /// </summary>
        public abstract IEnumerable<FileSystemInfoCache> EnumerateDirectories(string path, string searchPattern = "*.*");

        /// <summary>
        /// Any traversal type other than the teams or regular value falls through to the web/list
        /// strategy.
        /// </summary>
        protected FileSystemTraversor(FileSystemFolderTraversalType type, bool isLogFileInfo)
        {
            this.OperationId = Guid.NewGuid();

            if(type == FileSystemFolderTraversalType.TeamsFolderTraversal)
                this.traversor = new TeamChannelDirectoryTraverser(this);
            else if(type == FileSystemFolderTraversalType.RegularFolderTraversal)
                this.traversor = new PlainDirectoryTraverser(this);
            else
                this.traversor = new WebListDirectoryTraverser(this);

            this.StubsEnabled = isLogFileInfo;
            this.teamsFolderPath = string.Empty;
        }

        /// <summary>
        /// Sets the shared cache context from the element's type, then walks its content folder
        /// through the path overload. ArchiveType and the runtime class must agree. A mismatch, or
        /// any other type, throws ApplicationException before traversal starts. A list also sets
        /// its parent web, a web clears the list, a channel sets its parent team and a team clears
        /// the channel. The other pair of fields keeps whatever it held.
        /// </summary>
        public Task TraverseAsync(ArchiveElementBase element, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor, string searchPattern = "*.*")
        {
            if(element.ArchiveType == ArchiveElementType.List && element is ArchiveListCache)
            {
                this.ListCache = element as ArchiveListCache;
                this.WebCache = this.ListCache.ParentWeb;
                // Returns the path overload's task directly, so errors during traversal are logged
                // there rather than thrown to the caller.
                return this.TraverseAsync(element.ElementContentFolderPath, traversalOption, traversor, searchPattern);
            }

            if(element.ArchiveType == ArchiveElementType.Web && element is ArchiveWebCache)
            {
                this.WebCache = element as ArchiveWebCache;
                this.ListCache = null;
                return this.TraverseAsync(element.ElementContentFolderPath, traversalOption, traversor, searchPattern);
            }

            if(element.ArchiveType == ArchiveElementType.Channel && element is ArchiveChannelCache)
            {
                this.ChannelCache = element as ArchiveChannelCache;
                this.TeamCache = this.ChannelCache.ParentTeam;
                return this.TraverseAsync(element.ElementContentFolderPath, traversalOption, traversor, searchPattern);
            }

            if(element.ArchiveType == ArchiveElementType.Team && element is ArchiveTeamCache)
            {
                this.TeamCache = element as ArchiveTeamCache;
                this.ChannelCache = null;
                return this.TraverseAsync(element.ElementContentFolderPath, traversalOption, traversor, searchPattern);
            }

            throw new ApplicationException("Archive element is not in the expected format " + element.ElementFolderPath);
        }



        /// <summary>
        /// Traverses the file system using the passed source (might folder or single file)
        /// and passes each file or folder to the traversor callback
        /// </summary>
        /// <param name="path">Can be a single file or directory</param>
        /// <param name="traversor">Function that receives each file or folder with its relative address and name literal</param>
        /// <param name="searchPattern">Search pattern to filter files inside a directory</param>
        public async Task TraverseAsync(string path, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor, string searchPattern = "*.*")
        {
            // Every exception below, including the argument checks, is caught and logged with
            // OperationId, so the returned task completes without faulting.
            try
            {
                if(string.IsNullOrWhiteSpace(path))
                    throw new ArgumentNullException("Path cannot be empty or whitespaces");

                if(traversor == null)
                    throw new ArgumentNullException("Callback traversor is not provided");

                // The start item gets an empty relative address, so its direct content gets
                // addresses with no leading slash.
                string relativeAddress = string.Empty;

                // A file goes to the callback only when the Files flag is set. Without that flag,
                // a file path moves on to the IsDirectory test instead.
                if(this.IsFile(path) && (traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                {
                    var fileInfo = this.CreateFileCache(path);
                    // System files are skipped with a warning, and the callback is not called for
                    // them.
                    if(fileInfo.IsSystemFile)
                    {
                        ErrorLogger.GetInstance().WriteWarning(this.OperationId, "FileSystemTraversor", "TraverseAsync", "Ignored as it is a system file", path);
                        return;
                    }
                    var result = await traversor(fileInfo, relativeAddress, this.GetNameLiteral(fileInfo));
                    // For a single file, Break simply ends the call, because no other item
                    // follows.
                    if(result == FileSystemTraversalCallbackResult.Break)
                        return;
                }
                else if(this.IsDirectory(path))
                {
                    var directoryInfo = this.CreateDirectoryCache(path);
                    // A system directory is skipped with its whole subtree, and the callback is
                    // never called for it.
                    if(directoryInfo.IsSystemFile)
                    {
                        ErrorLogger.GetInstance().WriteWarning(this.OperationId, "FileSystemTraversor", "TraverseAsync", "Ignored as it is a system directory", path);
                        return;
                    }

                    // TopFolderOnly decides whether the start folder itself is reported. The full
                    // option set still controls files and recursion below it.
                    await this.traversor.TraverseDirectoryAsync(directoryInfo, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.TopFolderOnly) == FileSystemTraversalOption.TopFolderOnly, traversalOption, traversor);
                }
                else
                {
                    ErrorLogger.GetInstance().WriteWarning(this.OperationId, "FileSystemTraversor", "TraverseAsync", path, "Source item not found");
                }
            }
            catch(Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.OperationId, "FileSystemTraversor", "TraverseAsync", path, ex.Message);
            }
        }

        /// <summary>
        /// Builds a NameLiteral from the item's name and sets RenameState.Error with a message when
        /// NewName breaks a rule. Otherwise the status stays as NameLiteral's constructor set it.
        /// The checks run in order, and the first failure wins: invalid characters first, then the
        /// length limit and the _Files suffix for folders, or only the file length limit for files.
        /// Example: a folder named Report_files that passes the earlier checks is flagged by the
        /// case-insensitive suffix test.
        /// </summary>
        public NameLiteral GetNameLiteral(FileSystemInfoCache source)
        {
            NameLiteral nameLiteral = new NameLiteral(source.Name);

            if (!Utilities.SPItemNameValidator.IsValidName(nameLiteral.NewName))
            {
                nameLiteral.Status = RenameState.Error;
                // The validator's message has its double quotes escaped and is wrapped in square
                // brackets.
                nameLiteral.Message = $"[{Pelvera.SharePoint.Core.Extensions.StringExtension.EscapeDoubleQuote(Utilities.SPItemNameValidator.InvalidCharacterMessage)}]";
            }
            else
            {
                if (source.IsDirectory)
                {
                    // Folders and files have separate limits, and both are compared against the
                    // character count of NewName.
                    if (nameLiteral.NewName.Length > Utilities.SPItemNameValidator.MaxFolderNameLength)
                    {
                        nameLiteral.Status = RenameState.Error;
                        nameLiteral.Message = $"The specified folder name is too long. The folder name can have up to {Utilities.SPItemNameValidator.MaxFolderNameLength} characters or less.";
                    }
                    else if (nameLiteral.NewName.EndsWith("_Files", StringComparison.InvariantCultureIgnoreCase))
                    {
                        nameLiteral.Status = RenameState.Error;
                        nameLiteral.Message = "Thicket is not allowed to get created in SharePoint. Use renaming rules instead";
                    }
                }
                else if (nameLiteral.NewName.Length > Utilities.SPItemNameValidator.MaxFileNameLength)
                {
                    nameLiteral.Status = RenameState.Error;
                    nameLiteral.Message = $"The specified file name is too long. The file name can have up to {Utilities.SPItemNameValidator.MaxFileNameLength} characters or less.";
                }
            }

            return nameLiteral;
        }

        /// <summary>
        /// These four properties expose the shared context fields, so outside code and event
        /// handlers can read or replace the web, list, team and channel.
        /// </summary>
        public ArchiveWebCache CurrentWeb
        {
            get { return this.WebCache; }
            set { this.WebCache = value; }
        }

        public ArchiveListCache ContainingList
        {
            get { return this.ListCache; }
            set { this.ListCache = value; }
        }

        public ArchiveTeamCache CurrentTeam
        {
            get { return this.TeamCache; }
            set { this.TeamCache = value; }
        }

        public ArchiveChannelCache ContainingChannel
        {
            get { return this.ChannelCache; }
            set { this.ChannelCache = value; }
        }

        #region Folder Traversal

        /// <summary>
        /// Strategy for regular folders. It walks real files and subfolders and does no metadata or
        /// config handling.
        /// </summary>
        private sealed class PlainDirectoryTraverser : IDirectoryTraverser
        {
            private readonly FileSystemTraversor traverser;

            internal PlainDirectoryTraverser(FileSystemTraversor traverser)
            {
                this.traverser = traverser;
            }

            /// <summary>
            /// Reports the folder itself if asked, then its files, then its subfolders, depth
            /// first. The returned task finishes only when the whole subtree has been walked.
            /// </summary>
            public async Task TraverseDirectoryAsync(FileSystemInfoCache sourceDirectoryInfo, string searchPattern, string parentDirectoryRelativeAddress, bool traverseTopFolder, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor)
            {
                try
                {
                    // Computed up front, but NewName only feeds the relative address when the
                    // folder itself is reported.
                    NameLiteral sourceDirectoryNameLiteral = this.traverser.GetNameLiteral(sourceDirectoryInfo);
                    if (traverseTopFolder)
                    {
                        // The folder is reported with its parent's address, while its content gets
                        // an address that includes the folder's own name.
                        var result = await traversor(sourceDirectoryInfo, parentDirectoryRelativeAddress, sourceDirectoryNameLiteral);
                        // Break stops only this folder's subtree; sibling folders in the caller's
                        // loop carry on.
                        if (result == FileSystemTraversalCallbackResult.Break)
                            return;

                        // A folder whose name failed validation is still reported first. Its
                        // content is then skipped and an error is logged.
                        if (sourceDirectoryNameLiteral.Status == RenameState.Error)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, sourceDirectoryNameLiteral.Message, "Traversal suspended");
                            return;
                        }
                    }

                    // None is what the non-recursive branch passes to children, so such a child is
                    // reported and nothing below it is read.
                    if (traversalOption == FileSystemTraversalOption.None)
                        return;

                    // Builds the content address. With reporting on, parent a/b and folder c give
                    // a/b/c, and an empty parent with folder c gives c. When the folder is not
                    // reported, as for the start folder without TopFolderOnly, the address stays
                    // the parent's, so the start folder's content sits at the empty address.
                    var contentPrefix = parentDirectoryRelativeAddress.Length == 0 ? string.Empty : "/";
                    var stringFormat = traverseTopFolder ? "{0}{1}{2}" : "{0}";
                    string relativeAddress = string.Format(stringFormat, parentDirectoryRelativeAddress, contentPrefix, sourceDirectoryNameLiteral.NewName);
                    ErrorLogger.Trace(() => ErrorLogger.GetInstance().WriteLine(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", "Relative Address", relativeAddress));

                    #region Traverse file inside this directory

                    // Only files are filtered by the caller's search pattern.
                    if ((traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                    {
                        var files = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, searchPattern);
                        foreach (var sourceFile in files)
                        {
                            NameLiteral fileNameLiteral = this.traverser.GetNameLiteral(sourceFile);
                            var result = await traversor(sourceFile, relativeAddress, fileNameLiteral);
                            // Break ends the file loop only; subfolders below are still visited.
                            if (result == FileSystemTraversalCallbackResult.Break)
                                break;
                        }
                    }
                    #endregion

                    #region Traverse folder recursively

                    // Subfolders are entered only when Folders or Recursive is set.
                    if ((traversalOption & FileSystemTraversalOption.Folders) != FileSystemTraversalOption.Folders &&
                        (traversalOption & FileSystemTraversalOption.Recursive) != FileSystemTraversalOption.Recursive)
                        return;

                    var directories = this.traverser.EnumerateDirectories(sourceDirectoryInfo.FullName, "*.*");
                    foreach (var sourceDirectory in directories)
                    {
                        // With Recursive, the full options go down and each child is reported only
                        // if Folders is set. With Folders alone, each child folder is reported
                        // once with None, and its content is not read.
                        if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                        else
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                    }

                    #endregion
                }
                catch(Exception ex)
                {
                    // An error stops only this folder, including an enumeration failure, and is
                    // logged with the parent's address. A child's errors are caught inside the
                    // child's own call, so siblings still run.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                }
            }
        }

        /// <summary>
        /// Strategy for archive folders holding webs and lists. A folder with any .metadata file
        /// counts as archived content: each item is rebuilt as a stub through CreateStubFileAsync
        /// and reported instead of the real files, and its subfolders come from .folder.metadata
        /// files. Otherwise, .config folders load web, list, team or channel caches into the shared
        /// context before their matching content folder is walked. Plain subfolders are walked only
        /// when no config folder is recognised.
        /// </summary>
        private sealed class WebListDirectoryTraverser : IDirectoryTraverser
        {
            private readonly FileSystemTraversor traverser;

            internal WebListDirectoryTraverser(FileSystemTraversor traverser)
            {
                this.traverser = traverser;
            }

            public async Task TraverseDirectoryAsync(FileSystemInfoCache sourceDirectoryInfo, string searchPattern, string parentDirectoryRelativeAddress, bool traverseTopFolder, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor)
            {
                try
                {
                    NameLiteral sourceDirectoryNameLiteral = this.traverser.GetNameLiteral(sourceDirectoryInfo);
                    if (traverseTopFolder)
                    {
                        var result = await traversor(sourceDirectoryInfo, parentDirectoryRelativeAddress, sourceDirectoryNameLiteral);
                        if (result == FileSystemTraversalCallbackResult.Break)
                            return;

                        if (sourceDirectoryNameLiteral.Status == RenameState.Error)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, sourceDirectoryNameLiteral.Message, "Traversal suspended");
                            return;
                        }
                    }

                    if (traversalOption == FileSystemTraversalOption.None)
                        return;

                    var contentPrefix = parentDirectoryRelativeAddress.Length == 0 ? string.Empty : "/";
                    var stringFormat = traverseTopFolder ? "{0}{1}{2}" : "{0}";
                    string relativeAddress = string.Format(stringFormat, parentDirectoryRelativeAddress, contentPrefix, sourceDirectoryNameLiteral.NewName);
                    ErrorLogger.Trace(() => ErrorLogger.GetInstance().WriteLine(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", relativeAddress));

                    // Set by the first .metadata file seen, even one skipped below. It switches
                    // this folder from real files to stubs, and from real subfolders to
                    // .folder.metadata entries.
                    bool hasFoundFilesMetadata = false;

                    #region Stubbing all the Meta Data files

                    if ((traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                    {
                        // This pattern also matches .versions.metadata and .folder.metadata files.
                        // Both are skipped here; folder entries are handled in the later folder
                        // pass.
                        var metadataFiles = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, "*.metadata");

                        foreach (var sourceFile in metadataFiles)
                        {
                            try
                            {
                                hasFoundFilesMetadata = true;

                                if (sourceFile.Name.EndsWith(".versions.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                if (sourceFile.Name.EndsWith(".folder.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                // The stub built from the metadata stands in for the archived
                                // item. Its name, not the metadata file's name, is validated and
                                // reported.
                                var archivedOriginalFileCacheInfo = await sourceFile.CreateStubFileAsync(sourceDirectoryInfo, this.traverser.StubsEnabled);
                                NameLiteral fileNameLiteral = this.traverser.GetNameLiteral(archivedOriginalFileCacheInfo);
                                var result = await traversor(archivedOriginalFileCacheInfo, relativeAddress, fileNameLiteral);
                                // Break ends this metadata loop only; the folder pass further down
                                // still runs.
                                if (result == FileSystemTraversalCallbackResult.Break)
                                    break;
                            }
                            catch (ApplicationException ex)
                            {
                                // An error in one metadata file is logged, and the loop goes on to
                                // the next.
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                        }
                    }

                    #endregion

                    #region Traverse file inside this directory

                    // Real files are read only when no metadata file was found. The caller's
                    // search pattern applies here but not to the metadata enumeration above.
                    if (!hasFoundFilesMetadata && (traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                    {
                        var files = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, searchPattern);
                        foreach (var sourceFile in files)
                        {
                            //Skip the archive file
                            if (sourceFile.Name.Equals("master.dockitarchive", StringComparison.InvariantCultureIgnoreCase))
                                continue;

                            NameLiteral fileNameLiteral = this.traverser.GetNameLiteral(sourceFile);
                            var result = await traversor(sourceFile, relativeAddress, fileNameLiteral);
                            if (result == FileSystemTraversalCallbackResult.Break)
                                break;
                        }
                    }
                    #endregion

                    #region Traverse folder recursively

                    // Same gate as in the plain strategy: subfolders only with Folders or
                    // Recursive.
                    if ((traversalOption & FileSystemTraversalOption.Folders) != FileSystemTraversalOption.Folders &&
                        (traversalOption & FileSystemTraversalOption.Recursive) != FileSystemTraversalOption.Recursive)
                        return;

                    // In a metadata folder, subfolders come only from .folder.metadata stubs, and
                    // the method returns afterwards. Real subdirectories and config folders there
                    // are not visited.
                    if (hasFoundFilesMetadata)
                    {
                        var metadataFiles = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, "*.folder.metadata");
                        foreach (var sourceFile in metadataFiles)
                        {
                            try
                            {
                                if (sourceFile.Name.EndsWith(".versions.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                // The stub for a folder metadata file is walked as a directory,
                                // using the same Recursive and Folders rules as a real subfolder.
                                var metaDataCache = await sourceFile.CreateStubFileAsync(sourceDirectoryInfo, this.traverser.StubsEnabled);
                                if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                                    await this.TraverseDirectoryAsync(metaDataCache, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                                else
                                    await this.TraverseDirectoryAsync(metaDataCache, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                            }
                            catch (ApplicationException ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                        }

                        return;
                    }

                    // Config folders are read only in folders without metadata files.
                    bool isConfigFolderFound = false;
                    var configDirectories = this.traverser.EnumerateDirectories(sourceDirectoryInfo.FullName, "*.config");
                    foreach (var configDirectory in configDirectories)
                    {
                        // Drops the last extension to find the content folder next to the config
                        // folder. For example, a config folder named Docs.config maps to Docs
                        // under the same parent.
                        var directoryName = configDirectory.Name.Substring(0, configDirectory.Name.LastIndexOf("."));

                        var directoryTraversalInfo = this.traverser.CreateDirectoryCache($@"{sourceDirectoryInfo.FullName}\{directoryName}");
                        // Tries the cache types in order: web, list, team, channel. The first
                        // CreateCache that returns non-null decides the type. A list is created
                        // with the current web as parent, and a channel with the current team.
                        var archiveWebFileCache = await ArchiveWebCache.CreateCache(configDirectory);
                        if (archiveWebFileCache == null)
                        {
                            var archiveListFileCache = await ArchiveListCache.CreateCache(configDirectory, this.traverser.WebCache);
                            if (archiveListFileCache == null)
                            {
                                var archiveTeamFileCache = await ArchiveTeamCache.CreateCache(configDirectory);
                                if (archiveTeamFileCache == null)
                                {
                                    var archiveChannelFileCache = await ArchiveChannelCache.CreateCache(configDirectory, this.traverser.TeamCache);
                                    if (archiveChannelFileCache == null)
                                    {
                                        // No cache type matched, so this config folder is logged
                                        // and skipped, and its content folder is not walked.
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, "Unable to detect the configuration file inside config folder");
                                        continue;
                                    }
                                    else
                                    {
                                        // In this strategy a channel replaces only the channel
                                        // field, keeps the current team and raises no event.
                                        this.traverser.ChannelCache = archiveChannelFileCache;
                                    }
                                }
                                else
                                {
                                    // A team clears the channel so that one from an earlier team
                                    // is not carried over.
                                    this.traverser.TeamCache = archiveTeamFileCache;
                                    this.traverser.ChannelCache = null;
                                    this.traverser.OnTeamArchiveFileFound(new ArchiveFileFoundEventArgs(archiveTeamFileCache, directoryTraversalInfo));
                                }
                            }
                            else
                            {
                                // A list keeps the current web, team and channel.
                                this.traverser.ListCache = archiveListFileCache;
                                this.traverser.OnArchiveFileFound(new ArchiveFileFoundEventArgs(archiveListFileCache, directoryTraversalInfo));
                            }
                        }
                        else
                        {
                            // A web found here becomes the parent for every list config folder
                            // read after it, in this loop and below its content folder.
                            this.traverser.WebCache = archiveWebFileCache;
                            // A new web clears the list, team and channel, so none from an
                            // earlier folder is carried into this one.
                            this.traverser.ListCache = null;
                            this.traverser.TeamCache = null;
                            this.traverser.ChannelCache = null;
                            // Handlers run after the fields are updated and before the content
                            // folder is walked, so they see the new context first.
                            this.traverser.OnArchiveFileFound(new ArchiveFileFoundEventArgs(archiveWebFileCache, directoryTraversalInfo));
                        }

                        // Set only after a cache is recognised. An unrecognised config folder
                        // therefore does not stop plain subfolders from being walked.
                        isConfigFolderFound = true;

                        // The content folder is walked as a normal child. The shared fields are
                        // not restored afterwards, so the context left by the last config folder
                        // stays for later siblings and the rest of the traversal.
                        if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                            await this.TraverseDirectoryAsync(directoryTraversalInfo, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                        else
                            await this.TraverseDirectoryAsync(directoryTraversalInfo, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                    }

                    // Once any config folder has been recognised, other subfolders are not walked,
                    // including content folders that have no config folder.
                    if (isConfigFolderFound)
                        return;

                    // Fallback when there are no metadata files and no recognised config folders:
                    // every subfolder is walked as a plain child, config folders included.
                    var directories = this.traverser.EnumerateDirectories(sourceDirectoryInfo.FullName, "*.*");
                    foreach (var sourceDirectory in directories)
                    {
                        if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                        else
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                    }
                    #endregion
                }
                catch(Exception ex)
                {
                    // Errors from this folder, including cache loading, are logged with the
                    // parent's address, and only this folder's walk stops.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                }
            }
        }

        /// <summary>
        /// Same flow as the web/list strategy, except that config folders are tried only as a team
        /// and then as a channel, and both kinds raise TeamArchiveFileFound.
        /// </summary>
        private sealed class TeamChannelDirectoryTraverser : IDirectoryTraverser
        {
            private readonly FileSystemTraversor traverser;

            internal TeamChannelDirectoryTraverser(FileSystemTraversor traverser)
            {
                this.traverser = traverser;
            }

            public async Task TraverseDirectoryAsync(FileSystemInfoCache sourceDirectoryInfo, string searchPattern, string parentDirectoryRelativeAddress, bool traverseTopFolder, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor)
            {
                try
                {
                    NameLiteral sourceDirectoryNameLiteral = this.traverser.GetNameLiteral(sourceDirectoryInfo);
                    if (traverseTopFolder)
                    {
                        var result = await traversor(sourceDirectoryInfo, parentDirectoryRelativeAddress, sourceDirectoryNameLiteral);
                        if (result == FileSystemTraversalCallbackResult.Break)
                            return;

                        if (sourceDirectoryNameLiteral.Status == RenameState.Error)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, sourceDirectoryNameLiteral.Message, "Traversal suspended");
                            return;
                        }
                    }

                    if (traversalOption == FileSystemTraversalOption.None)
                        return;

                    var contentPrefix = parentDirectoryRelativeAddress.Length == 0 ? string.Empty : "/";
                    var stringFormat = traverseTopFolder ? "{0}{1}{2}" : "{0}";
                    string relativeAddress = string.Format(stringFormat, parentDirectoryRelativeAddress, contentPrefix, sourceDirectoryNameLiteral.NewName);
                    ErrorLogger.Trace(() => ErrorLogger.GetInstance().WriteLine(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", relativeAddress));

                    // As in the web/list strategy, one .metadata file switches this folder to
                    // stubs and to folder.metadata subfolders.
                    bool hasFoundFilesMetadata = false;

                    #region Stubbing all the Meta Data files

                    // Metadata files are stubbed and reported exactly as in the web/list strategy.
                    if ((traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                    {
                        var metadataFiles = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, "*.metadata");

                        foreach (var sourceFile in metadataFiles)
                        {
                            try
                            {
                                hasFoundFilesMetadata = true;

                                if (sourceFile.Name.EndsWith(".versions.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                if (sourceFile.Name.EndsWith(".folder.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                var archivedOriginalFileCacheInfo = await sourceFile.CreateStubFileAsync(sourceDirectoryInfo, this.traverser.StubsEnabled);
                                NameLiteral fileNameLiteral = this.traverser.GetNameLiteral(archivedOriginalFileCacheInfo);
                                var result = await traversor(archivedOriginalFileCacheInfo, relativeAddress, fileNameLiteral);
                                if (result == FileSystemTraversalCallbackResult.Break)
                                    break;
                            }
                            catch (ApplicationException ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                        }
                    }

                    #endregion

                    #region Traverse file inside this directory

                    // Real files are walked only when no metadata file was found, skipping the
                    // archive file.
                    if (!hasFoundFilesMetadata && (traversalOption & FileSystemTraversalOption.Files) == FileSystemTraversalOption.Files)
                    {
                        var files = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, searchPattern);
                        foreach (var sourceFile in files)
                        {
                            //Skip the archive file
                            if (sourceFile.Name.Equals("master.dockitarchive", StringComparison.InvariantCultureIgnoreCase))
                                continue;

                            NameLiteral fileNameLiteral = this.traverser.GetNameLiteral(sourceFile);
                            var result = await traversor(sourceFile, relativeAddress, fileNameLiteral);
                            if (result == FileSystemTraversalCallbackResult.Break)
                                break;
                        }
                    }
                    #endregion

                    #region Traverse folder recursively

                    if ((traversalOption & FileSystemTraversalOption.Folders) != FileSystemTraversalOption.Folders &&
                        (traversalOption & FileSystemTraversalOption.Recursive) != FileSystemTraversalOption.Recursive)
                        return;

                    // A metadata folder walks only its folder.metadata stubs and then returns,
                    // without looking for config folders.
                    if (hasFoundFilesMetadata)
                    {
                        var metadataFiles = this.traverser.EnumerateFiles(sourceDirectoryInfo.FullName, "*.folder.metadata");
                        foreach (var sourceFile in metadataFiles)
                        {
                            try
                            {
                                if (sourceFile.Name.EndsWith(".versions.metadata", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                var metaDataCache = await sourceFile.CreateStubFileAsync(sourceDirectoryInfo, this.traverser.StubsEnabled);
                                if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                                    await this.TraverseDirectoryAsync(metaDataCache, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                                else
                                    await this.TraverseDirectoryAsync(metaDataCache, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                            }
                            catch (ApplicationException ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                            }
                        }

                        return;
                    }

                    bool isConfigFolderFound = false;
                    var configDirectories = this.traverser.EnumerateDirectories(sourceDirectoryInfo.FullName, "*.config");
                    foreach (var configDirectory in configDirectories)
                    {
                        var directoryName = configDirectory.Name.Substring(0, configDirectory.Name.LastIndexOf("."));

                        var directoryTraversalInfo = this.traverser.CreateDirectoryCache($@"{sourceDirectoryInfo.FullName}\{directoryName}");
                        // Team is tried before channel. A channel is created with the current
                        // TeamCache, which may come from an earlier team config folder, the
                        // element overload or CurrentTeam.
                        var archiveTeamFileCache = await ArchiveTeamCache.CreateCache(configDirectory);
                        if (archiveTeamFileCache == null)
                        {
                            var archiveChannelFileCache = await ArchiveChannelCache.CreateCache(configDirectory, this.traverser.TeamCache);
                            if (archiveChannelFileCache == null)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, "Unable to detect the configuration file inside config folder");
                                continue;
                            }
                            else
                            {
                                // Unlike the web/list strategy, a channel here raises
                                // TeamArchiveFileFound; the current team is kept.
                                this.traverser.ChannelCache = archiveChannelFileCache;
                                this.traverser.OnTeamArchiveFileFound(new ArchiveFileFoundEventArgs(archiveChannelFileCache, directoryTraversalInfo));
                            }
                        }
                        else
                        {
                            // A team clears the channel so that one from an earlier team is not
                            // carried over.
                            this.traverser.TeamCache = archiveTeamFileCache;
                            this.traverser.ChannelCache = null;
                            this.traverser.OnTeamArchiveFileFound(new ArchiveFileFoundEventArgs(archiveTeamFileCache, directoryTraversalInfo));
                        }

                        isConfigFolderFound = true;

                        if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                            await this.TraverseDirectoryAsync(directoryTraversalInfo, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                        else
                            await this.TraverseDirectoryAsync(directoryTraversalInfo, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                    }

                    // As in the web/list strategy, recognising any config folder means plain
                    // subfolders are not walked.
                    if (isConfigFolderFound)
                        return;

                    var directories = this.traverser.EnumerateDirectories(sourceDirectoryInfo.FullName, "*.*");
                    foreach (var sourceDirectory in directories)
                    {
                        if ((traversalOption & FileSystemTraversalOption.Recursive) == FileSystemTraversalOption.Recursive)
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, (traversalOption & FileSystemTraversalOption.Folders) == FileSystemTraversalOption.Folders, traversalOption, traversor);
                        else
                            await this.TraverseDirectoryAsync(sourceDirectory, searchPattern, relativeAddress, true, FileSystemTraversalOption.None, traversor);
                    }

                    #endregion
                }
                catch(Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "TraverseDirectoryAsync", sourceDirectoryInfo.FullName, parentDirectoryRelativeAddress, ex.Message);
                }
            }
        }

        /// <summary>
        /// Common shape of the three strategies. parentDirectoryRelativeAddress is the address the
        /// folder itself is reported with, and traverseTopFolder decides whether it is reported at
        /// all.
        /// </summary>
        private interface IDirectoryTraverser
        {
            Task TraverseDirectoryAsync(FileSystemInfoCache sourceDirectoryInfo, string searchPattern, string parentDirectoryRelativeAddress, bool traverseTopFolder, FileSystemTraversalOption traversalOption, Func<FileSystemInfoCache, string, NameLiteral, Task<FileSystemTraversalCallbackResult>> traversor);
        }

        #endregion

        /// <summary>
        /// Raised for web and list config folders. A handler exception is logged and not rethrown,
        /// so the traversal continues. Handlers after the failing one in the invocation list are
        /// not called.
        /// </summary>
        protected virtual void OnArchiveFileFound(ArchiveFileFoundEventArgs e)
        {
            try
            {
                this.ArchiveFileFound?.Invoke(this, e);
            }
            catch(Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "OnArchiveFileFound", e.Element?.ElementFolderPath, e.ElementType.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Raised for team config folders in both archive strategies, and for channel config
        /// folders only in the team/channel strategy. Handler exceptions are logged and not
        /// rethrown.
        /// </summary>
        protected virtual void OnTeamArchiveFileFound(ArchiveFileFoundEventArgs e)
        {
            try
            {
                this.TeamArchiveFileFound?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemTraversor", "OnTeamArchiveFileFound", e.Element?.ElementFolderPath, e.ElementType.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Handlers receive the loaded cache and the content folder it belongs to, before that
        /// folder is walked.
        /// </summary>
        public event EventHandler<ArchiveFileFoundEventArgs> TeamArchiveFileFound;
        public event EventHandler<ArchiveFileFoundEventArgs> ArchiveFileFound;
    }
}
