/*
 * Turns a proxy .metadata file into a cache entry for the archived entity it describes, with that
 * entity's versions attached. CreateStubFileAsync asks MountStrategy.CreateMount to pick a
 * strategy from the metadata file's name: an item list mount, a folder mount, or a library file
 * mount. Each strategy collects FileSystemInfoVersion entries, takes the latest as the new entry
 * and passes the rest as its FileVersions. When the folder and list mounts find no versions file,
 * they build a single version from the _UIVersionString property instead. Failures are logged and
 * reported as null rather than thrown, so callers must check the result.
 */
namespace Core.FileSystem
{
    using System.Threading.Tasks;
    using System.IO;
    using System;
    using System.Linq;
    using System.Xml.XPath;
    using Pelvera.SharePoint.Core;
    using System.Collections.Generic;
    using global::Core.FileSystem.Providers;
    using global::Diagnostics2;

    public sealed partial class FileSystemInfoCache
    {
        /// <summary>
        /// Returns null when this entry is not a proxy file or when mounting fails.
        /// containingFolder is searched for content files by the library mount and used as the
        /// parent path by every mount.
        /// </summary>
        public async Task<FileSystemInfoCache> CreateStubFileAsync(FileSystemInfoCache containingFolder, bool useNativeFileSystemApi = true)
        {
            // IsProxyFile accepts a non-directory whose name ends in .metadata but not in
            // .versions.metadata, so version files and folders are rejected here.
            if (!IsProxyFile)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "CreateStubFileAsync", "Not a valid proxy file provided", FullName);
                return null;
            }
            try
            {
                // Exceptions from choosing or running the strategy end up in the catch below, so
                // they are logged and turned into a null result.
                return await MountStrategy.CreateMount(this, containingFolder, useNativeFileSystemApi).MountAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "CreateStubFileAsync", FullName, ex.Message);
            }
            return null;
        }
        /// <summary>
        /// Represents an interface that contains the implementation of a factory that returns an archive file 
        /// given a .metadata file. 
        /// </summary>
        internal abstract class MountStrategy
        {
            /// <summary>
            /// Returns the cache entry for the latest version, with the remaining versions
            /// attached, or null when no usable version is found or an error occurs.
            /// </summary>
            protected internal abstract Task<FileSystemInfoCache> MountAsync();

            /// <summary>
            /// Picks a strategy by name. "00000042.metadata" gives "00000042", which parses to 42
            /// and formats back to "00000042", so it becomes a list item. "42.metadata" fails the
            /// padding comparison and is not a folder metadata name, so it becomes a library file.
            /// "Reports.folder.metadata" becomes a folder.
            /// </summary>
            internal static MountStrategy CreateMount(FileSystemInfoCache metadataFile, FileSystemInfoCache containingFolder, bool useNativeFileSystemApi)
            {
                var chkInt = 0;

                // Replace removes every occurrence of ".metadata" in the name, not only a trailing
                // suffix.
                string checkVersionFolder = metadataFile.Name.Replace(".metadata", "");

                // The round-trip comparison rejects unpadded or signed forms such as "42" or
                // "+0000042". Names longer than eight digits still match, because "123456789"
                // formats to itself.
                if (Int32.TryParse(checkVersionFolder, out chkInt) && string.Equals(checkVersionFolder, string.Format("{0:00000000}", chkInt), StringComparison.InvariantCultureIgnoreCase))
                {
                    // The numeric test runs first. "00000042.folder.metadata" reduces to
                    // "00000042.folder", which fails TryParse, so it still reaches the folder
                    // test.
                    return new ListFileMount(metadataFile, containingFolder, useNativeFileSystemApi);
                }
                else if (metadataFile.Name.EndsWith(".folder.metadata", StringComparison.InvariantCultureIgnoreCase))
                {
                    return new FolderFileMount(metadataFile, containingFolder, useNativeFileSystemApi);
                }
                return new LibraryFile(metadataFile, containingFolder, useNativeFileSystemApi);
            }

            /// <summary>
            /// vString must be non-null, since Contains throws on null. Every 'v' is stripped, the
            /// rest is split on '.', and the first two parts must parse as longs. For example,
            /// "v2.5" gives 2 and 5 and returns true, and "v1.0.3" gives 1 and 0 because the third
            /// part is ignored. A dotless string returns false without logging.
            /// </summary>
            protected bool TryParseVersion(string vString, out long majorVersion, out long minorVersion)
            {
                majorVersion = 0;
                minorVersion = 0;
                bool success = false;
                if (vString.Contains("."))
                {
                    string[] splitVersion = vString.Replace("v", "").Split('.');
                    if (splitVersion != null
                        && splitVersion.Length > 0 &&
                        long.TryParse(splitVersion[0], out majorVersion)
                        && splitVersion.Length > 1 && long.TryParse(splitVersion[1], out minorVersion))
                    {
                        // A version of 0.0 counts as failure. On failure the out values keep
                        // whatever parsing left, so "v2.x" leaves major at 2 and minor at 0.
                        success = (majorVersion > 0 || minorVersion > 0);
                    }

                    if (!success)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetVersionHive", vString);
                    }

                    return success;
                }
                return false;
            }
        }

        /// <summary>
        /// Mounts a library document by finding sibling files named
        /// "&lt;original&gt;.v&lt;major&gt;.&lt;minor&gt;.content" in the containing folder. Each
        /// such file becomes one version.
        /// </summary>
        private sealed class LibraryFile : MountStrategy
        {
            private FileSystemInfoCache metadataFile;
            private FileSystemInfoCache containingFolder;
            private bool useNativeFileSystemApi;
            internal LibraryFile(FileSystemInfoCache metadataFile, FileSystemInfoCache containingFolder, bool useNativeFileSystemApi = true)
            {
                this.metadataFile = metadataFile;
                this.containingFolder = containingFolder;
                this.useNativeFileSystemApi = useNativeFileSystemApi;
            }
            /// <summary>
            /// Checks an entry against the naming rule and parses its version; directories are
            /// never matched. For example, with original "Report.docx", the entry
            /// "Report.docx.v3.2.content" loses its prefix to give "v3.2.content". It then loses
            /// ".content" to give "v3.2", which parses to 3 and 2. Prefix and suffix matching
            /// ignore case.
            /// </summary>
            private bool VersionCheck(FileSystemInfoCache relativeFolder, string contentToCheck, out long majorVersion, out long minorVersion)
            {
                string prefixToCheck = contentToCheck + ".";
                string suffixToCheck = ".content";
                if (!relativeFolder.IsDirectory &&
                    relativeFolder.Name.StartsWith(prefixToCheck, StringComparison.InvariantCultureIgnoreCase) &&
                    relativeFolder.Name.EndsWith(suffixToCheck, StringComparison.InvariantCultureIgnoreCase))
                {
                    string trimmedContent = relativeFolder.Name.Substring(prefixToCheck.Length);
                    trimmedContent = trimmedContent.Replace(suffixToCheck, string.Empty);
                    return TryParseVersion(trimmedContent, out majorVersion, out minorVersion);
                }
                // Non-matching entries report version 0.0 alongside false.
                majorVersion = 0;
                minorVersion = 0;
                return false;
            }
            protected internal async override Task<FileSystemInfoCache> MountAsync()
            {
                try
                {
                    //Original File
                    string originalFileName = metadataFile.Name.Replace(".metadata", ""); //remove only these many characters, so that we get the original file name

                    // Generate version fileinfocache 
                    List<FileSystemInfoVersion> fileVersions = new List<FileSystemInfoVersion>();
                    // A regular folder traversal restricted to files reads the containing folder's
                    // entries. Each entry is passed to the callback below as relativeFolder.
                    FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                    // Task to continue; as we don't need this for library files.
                    var traversorContinueTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);
                    // The name pattern is passed to the traversor, but VersionCheck still
                    // validates the prefix, the suffix and the numeric parts of each entry it
                    // receives.
                    await traversor.TraverseAsync(containingFolder.FullName, FileSystemTraversalOption.Files, (relativeFolder, directoryPath, namePart) =>
                    {
                        long minorVersion = 0, majorVersion = 0;
                        if (VersionCheck(relativeFolder, originalFileName, out majorVersion, out minorVersion))
                        {
                            FileSystemArchiveEntity currentFileEntity = new
                                FileSystemArchiveEntity(originalFileName, ArchiveEntityType.File, majorVersion,
                                    minorVersion);
                            // These setters give the content file what LoadProperties needs.
                            // SetParentFolder stores the folder path, without which properties
                            // come back empty. The entity supplies the metadata file names and
                            // version label.
                            relativeFolder.SetArchiveEntity(currentFileEntity);
                            relativeFolder.SetAssociatedProxyFile(metadataFile);

                            relativeFolder.SetParentFolder(containingFolder);
                            relativeFolder.SetContainingList(metadataFile);

                            FileSystemInfoVersion versionedFileInFolder =
                                new FileSystemInfoVersion(currentFileEntity, relativeFolder);
                            // fileVersions is captured by the closure and filled while the
                            // traversal is awaited.
                            fileVersions.Add(versionedFileInFolder);
                        }

                        return traversorContinueTask;
                    }, originalFileName + ".v*.*.content");

                    // Pick the last version from fileversions
                    var latestFileWithInVersionHive =
                        fileVersions.OrderBy(p => p.Weightage).LastOrDefault();

                    // The list is sorted ascending by Weightage and the last element is taken as
                    // latest. OrderBy is stable, so among equal weightage the entry added last
                    // wins. An empty list yields null.
                    if (latestFileWithInVersionHive == null)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "LibraryFile", "MountAsync", "There is no latest version found for the provided proxy file", metadataFile.FullName);
                        return null;
                    }
                    else
                    {
                        // The latest entry is removed so that FileVersions of the new cache holds
                        // only the older versions.
                        fileVersions.Remove(latestFileWithInVersionHive);

                        // Pick the latest content file info cache and initialize a new file info cache
                        return new
                            FileSystemInfoCache(metadataFile.traversor, containingFolder, latestFileWithInVersionHive, fileVersions);
                    }
                }
                catch (Exception ex)
                {
                    // Any exception during traversal or construction is logged and yields null.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "LibraryFile", "MountAsync", metadataFile.FullName, ex.Message);
                }

                return null;
            }
        }

        /// <summary>
        /// Mounts folder X, described by "X.folder.metadata", as a directory cache of X in the
        /// containing folder. Its versions come from the sibling "X.folder.versions.metadata" when
        /// that file exists.
        /// </summary>
        private sealed class FolderFileMount : MountStrategy
        {
            private FileSystemInfoCache metadataFile;
            private FileSystemInfoCache containingFolder;
            private bool useNativeFileSystemApi;
            internal FolderFileMount(FileSystemInfoCache metadataFile, FileSystemInfoCache containingFolder, bool useNativeFileSystemApi = true)
            {
                this.metadataFile = metadataFile;
                this.containingFolder = containingFolder;
                this.useNativeFileSystemApi = useNativeFileSystemApi;
            }

            protected internal async override Task<FileSystemInfoCache> MountAsync()
            {
                try
                {
                    List<FileSystemInfoVersion> fileVersions = new List<FileSystemInfoVersion>();
                    List<ArchiveVersion> archiveVersions = new List<ArchiveVersion>();
                    long minorVersion = 0, majorVersion = 0;
                    // For example, "Reports.folder.metadata" gives "Reports", so the folder path
                    // becomes containingFolder\Reports.
                    string originalFileName = metadataFile.Name.Replace(".folder.metadata", "");
                    string actualFolderPath = Path.Combine(containingFolder.FullName, originalFileName);
                    // For example, "C:\a\Reports.folder.metadata" becomes
                    // "C:\a\Reports.folder.versions.metadata". Replace acts on every occurrence in
                    // the full path.
                    string versionedMetadataFilePath = metadataFile.FullName.Replace(".metadata", ".versions.metadata");
                    FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
                    // With a versions file, each distinct parsed version becomes its own entry.
                    // Without one, a single version is read from the proxy's _UIVersionString.
                    if (traversor.IsFile(versionedMetadataFilePath))
                    {
                        XPathDocument xPathDocument = new XPathDocument(versionedMetadataFilePath);
                        XPathNavigator navigator = xPathDocument.CreateNavigator();
                        // Selects every Version attribute on any Property element. Many properties
                        // share one version value, which is why Distinct is applied below.
                        XPathNodeIterator versionNodes = navigator.Select("//Property/@Version", SPClaimsContext.DefaultNamespaces);
                        // delayTask is a single static Task.Delay(1). Once it has completed, this
                        // await continues without yielding.
                        await FileSystemInfoCache.delayTask;

                        if (versionNodes != null)
                        {
                            List<string> versions = new List<string>();
                            // The attribute values are copied into a list before deduplication.
                            foreach (XPathNavigator navigatorInternal in versionNodes)
                            {
                                versions.Add(navigatorInternal.Value);
                            }
                            foreach (string version in versions.Distinct())
                            {
                                // The "v" prefix is stripped again by TryParseVersion, and the
                                // prefixed string is kept as the version's label. For example,
                                // "2.1" becomes "v2.1", which parses to 2 and 1; "0.0" is rejected
                                // and logged.
                                string vString = "v" + version;

                                if (TryParseVersion(vString, out majorVersion, out minorVersion))
                                {
                                    ArchiveVersion vinfo = new ArchiveVersion(majorVersion, minorVersion, vString);
                                    archiveVersions.Add(vinfo);
                                }
                            }
                        }
                        // The ascending order here sets the order in which entries enter
                        // fileVersions, and therefore the order left in FileVersions.
                        var latestFileWithInVersionHive =
                            archiveVersions.OrderBy(p => p.Weightage);

                        foreach (var eachVersion in latestFileWithInVersionHive)
                        {
                            // Each version gets its own directory cache of the same path because
                            // the setters below mutate the instance. Sharing one instance would
                            // leave every version carrying the last entity.
                            FileSystemInfoCache dirInfoWithInVersiosnHive = traversor.CreateDirectoryCache(actualFolderPath);
                            FileSystemArchiveEntity fileEntity = new FileSystemArchiveEntity(originalFileName, ArchiveEntityType.Folder, eachVersion.MajorVersion, eachVersion.MinorVersion);
                            dirInfoWithInVersiosnHive.SetArchiveEntity(fileEntity);
                            dirInfoWithInVersiosnHive.SetAssociatedProxyFile(metadataFile);
                            dirInfoWithInVersiosnHive.SetParentFolder(containingFolder);

                            dirInfoWithInVersiosnHive.SetContainingList(metadataFile);

                            fileVersions.Add(new FileSystemInfoVersion(fileEntity, dirInfoWithInVersiosnHive));
                        }


                        // Pick the last version from fileversions
                        var latestFileWithInVersionHiveF = fileVersions.OrderBy(p => p.Weightage).LastOrDefault();

                        // This is null when the versions file yields no parsable version other
                        // than 0.0.
                        if (latestFileWithInVersionHiveF == null)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FolderFile", "MountAsync", "There is no latest version found for the provided proxy file", metadataFile.FullName);
                            return null;
                        }
                        else
                        {
                            // The latest entry is removed so that only the older folder versions
                            // remain in FileVersions.
                            fileVersions.Remove(latestFileWithInVersionHiveF);
                            // Pick the latest content file info cache and initialize a new file info cache
                            return new
                                FileSystemInfoCache(metadataFile.traversor, containingFolder,
                                    latestFileWithInVersionHiveF, fileVersions);
                        }

                    }
                    else
                    {
                        // Reads the proxy's own properties through GetProperties. A missing key
                        // makes the indexer throw KeyNotFoundException, which the catch below
                        // turns into a logged null.
                        string uiVersionString = metadataFile.GetProperties(metadataFile.FullName)["_UIVersionString"];
                        if (!TryParseVersion(uiVersionString, out majorVersion, out minorVersion))
                        {
                            // When parsing fails, the folder is still mounted, with major -1 and
                            // minor 0 marking an unparsed version.
                            majorVersion = -1;  //the file cound't have been uploaded before any version has been created.
                            minorVersion = 0;
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache.FolderFile", "MountAsync", uiVersionString ?? "Unable to get UI version string", metadataFile.FullName);
                            // If UI version string is empty, that would mean the version is 0 only; and the version timeline needs to be uploaded as 1. 
                            // this is to handle the cases where, the users has manually removed all the item's version information from the database or as 
                            // glitch, by default the folder could not have been uploaded without atleast one version, there is no way to trace this because it is harmless.  
                        }

                        // Only one version exists on this path, and fileVersions stays empty, so
                        // FileVersions of the result is empty.
                        FileSystemInfoCache currentFolder = traversor.CreateDirectoryCache(actualFolderPath);
                        FileSystemArchiveEntity fileEntity = new FileSystemArchiveEntity(originalFileName, ArchiveEntityType.Folder, majorVersion, minorVersion);
                        currentFolder.SetArchiveEntity(fileEntity);
                        currentFolder.SetAssociatedProxyFile(metadataFile);
                        currentFolder.SetParentFolder(containingFolder);
                        currentFolder.SetContainingList(metadataFile);
                        FileSystemInfoVersion curVersion = new FileSystemInfoVersion(fileEntity, currentFolder);

                        return new
                            FileSystemInfoCache(metadataFile.traversor, containingFolder, curVersion, fileVersions);
                    }
                }
                catch (Exception ex)
                {
                    // Errors from XML loading, property reading or cache creation are logged, and
                    // null is returned.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FolderFile", "MountAsync", metadataFile.FullName, ex.Message);
                }

                return null;
            }
        }

        /// <summary>
        /// Mounts a list item whose proxy name is an eight-or-more digit number. Unlike the folder
        /// mount, every version caches the metadata file itself as the entry.
        /// </summary>
        private sealed class ListFileMount : MountStrategy
        {
            private FileSystemInfoCache metadataFile;
            private FileSystemInfoCache containingFolder;
            private bool useNativeFileSystemApi;

            public ListFileMount(FileSystemInfoCache metadataFile, FileSystemInfoCache containingFolder, bool useNativeFileSystemApi)
            {
                this.metadataFile = metadataFile;
                this.containingFolder = containingFolder;
                this.useNativeFileSystemApi = useNativeFileSystemApi;
            }

            protected internal async override Task<FileSystemInfoCache> MountAsync()
            {

                try
                {
                    List<FileSystemInfoVersion> fileVersions = new List<FileSystemInfoVersion>();
                    List<ArchiveVersion> archiveVersions = new List<ArchiveVersion>();
                    long minorVersion = 0, majorVersion = 0;
                    string metadataFilePath = metadataFile.FullName;
                    // For example, "C:\l\00000042.metadata" becomes
                    // "C:\l\00000042.versions.metadata".
                    string versionedMetadataFilePath = metadataFile.FullName.Replace(".metadata", ".versions.metadata");
                    FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
                    if (traversor.IsFile(versionedMetadataFilePath))
                    {
                        XPathDocument xPathDocument = new XPathDocument(versionedMetadataFilePath);
                        XPathNavigator navigator = xPathDocument.CreateNavigator();
                        XPathNodeIterator versionNodes = navigator.Select("//Property/@Version", SPClaimsContext.DefaultNamespaces);
                        // This is the same shared delay as in the folder mount; it yields only
                        // while the static task is still pending.
                        await FileSystemInfoCache.delayTask;

                        if (versionNodes != null)
                        {
                            List<string> versions = new List<string>();
                            foreach (XPathNavigator navigatorInternal in versionNodes)
                            {
                                versions.Add(navigatorInternal.Value);
                            }
                            foreach (string version in versions.Distinct())
                            {
                                string vString = "v" + version;

                                if (TryParseVersion(vString, out majorVersion, out minorVersion))
                                {
                                    ArchiveVersion vinfo = new ArchiveVersion(majorVersion, minorVersion, vString);
                                    archiveVersions.Add(vinfo);
                                }
                            }
                        }
                        var latestFileWithInVersionHive =
                            archiveVersions.OrderBy(p => p.Weightage);

                        foreach (var eachVersion in latestFileWithInVersionHive)
                        {
                            // A separate file cache is created per version because the setters
                            // below mutate the instance.
                            FileSystemInfoCache fileInfoWithInVersiosnHive = traversor.CreateFileCache(metadataFilePath);
                            // The entity is named after the metadata file, for example
                            // "00000042.metadata", rather than a stripped name.
                            FileSystemArchiveEntity fileEntity = new FileSystemArchiveEntity(fileInfoWithInVersiosnHive.Name, ArchiveEntityType.ListItem, eachVersion.MajorVersion, eachVersion.MinorVersion);
                            fileInfoWithInVersiosnHive.SetArchiveEntity(fileEntity);
                            fileInfoWithInVersiosnHive.SetAssociatedProxyFile(metadataFile);
                            fileInfoWithInVersiosnHive.SetParentFolder(containingFolder);
                            fileInfoWithInVersiosnHive.SetContainingList(metadataFile);
                            fileVersions.Add(new FileSystemInfoVersion(fileEntity, fileInfoWithInVersiosnHive));
                        }


                        // Pick the last version from fileversions
                        var latestFileWithInVersionHiveF = fileVersions.OrderBy(p => p.Weightage).LastOrDefault();

                        // This is null when no parsable nonzero version was found in the versions
                        // file.
                        if (latestFileWithInVersionHiveF == null)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "LibraryFile", "MountAsync", "There is no latest version found for the provided proxy file", metadataFile.FullName);
                            return null;
                        }
                        else
                        {
                            // The latest entry is taken out so that FileVersions lists only the
                            // remaining item versions.
                            fileVersions.Remove(latestFileWithInVersionHiveF);
                            return
                                new FileSystemInfoCache(metadataFile.traversor, containingFolder, latestFileWithInVersionHiveF, fileVersions);
                        }

                    }
                    else
                    {
                        // A missing _UIVersionString key throws KeyNotFoundException, which the
                        // catch at the end of this method logs and turns into null.
                        string uiVersionString = metadataFile.GetProperties(metadataFile.FullName)["_UIVersionString"];

                        if (!TryParseVersion(uiVersionString, out majorVersion, out minorVersion))
                        {
                            // An unparsed version is recorded as -1.0, and the item is still
                            // mounted with no other versions.
                            majorVersion = -1;  //the file cound't have been uploaded before any version has been created.
                            minorVersion = 0;
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache.FolderFile", "MountAsync", uiVersionString ?? "Unable to get UI version string", metadataFile.FullName);
                            // If UI version string is empty, that would mean the version is 0 only; and the version timeline needs to be uploaded as 1. 
                            // this is to handle the cases where, the users has manually removed all the item's version information from the database or as 
                            // glitch, by default the folder could not have been uploaded without atleast one version, there is no way to trace this because it is harmless.  
                        }

                        // The metadata file path is cached through the file factory here,
                        // as in the versioned branch.
                        FileSystemInfoCache currentFolder = traversor.CreateFileCache(metadataFilePath);

                        FileSystemArchiveEntity fileEntity = new FileSystemArchiveEntity(currentFolder.Name, ArchiveEntityType.ListItem, majorVersion, minorVersion);

                        // Each setter assigns a separate field, so the order of these four calls
                        // does not affect the result.
                        currentFolder.SetAssociatedProxyFile(metadataFile);
                        currentFolder.SetParentFolder(containingFolder);
                        currentFolder.SetArchiveEntity(fileEntity);
                        currentFolder.SetContainingList(metadataFile);
                        FileSystemInfoVersion curVersion = new FileSystemInfoVersion(fileEntity, currentFolder);

                        return new
                            FileSystemInfoCache(metadataFile.traversor, containingFolder, curVersion, fileVersions);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure is logged, and null is returned to CreateStubFileAsync.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "ListFile", "MountAsync", metadataFile.FullName, ex.Message);
                }

                return null;
            }
        }
    }
}
