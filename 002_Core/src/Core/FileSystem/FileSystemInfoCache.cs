using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Core.Archive;
using Core.Archive.Teams;
using Core.Native;
using Core.Utilities;
using Diagnostics2;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pelvera.SharePoint.Core;
namespace Core.FileSystem
{

    /// <summary>
    /// Represents a file or directory handle that is wrapper around the .NET File System encapsulating the file/folder and its immediate contents.
    /// </summary>
    public sealed partial class FileSystemInfoCache
    {
        private readonly bool useNativeFileSystemApi;
        private readonly bool isLatestVersion;
        private readonly FileSystemHandler fileSystemHandler;
        private string containingFolderPath;
        private FileSystemInfoCache associatedProxyFile;
        private List<FileSystemInfoVersion> fileVersions = new List<FileSystemInfoVersion>();
        private readonly ArchiveWebCache parentWeb;
        private readonly ArchiveTeamCache parentTeam;
        private readonly ArchiveChannelCache containingChannel;

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> bound to the specified traversor.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        private FileSystemInfoCache(FileSystemTraversor traversor)
        {
            // The traversor supplies the containing list, web, channel and team, so every other
            // constructor must chain through this one to get them.
            this.traversor = traversor;
            isLatestVersion = false;
            _containingList = traversor.ContainingList;
            parentWeb = traversor.CurrentWeb;
            containingChannel = traversor.ContainingChannel;
            parentTeam = traversor.CurrentTeam;
            // Properties, attachments and the hive check are deferred so that merely enumerating
            // items never opens their metadata files; PublicationOnly lets racing threads each run
            // the loader while only the first result is kept.
            isListVersionHive = new Lazy<bool>(() => GetListVersionHive());
            properties = new AsyncLazy<Dictionary<string, string>>(() => GetPropertiesAsync(), LazyThreadSafetyMode.PublicationOnly);
            attachments = new AsyncLazy<List<string>>(() => GetAttachments(), LazyThreadSafetyMode.PublicationOnly);
            fileSystemHandler = FileSystemHandler.CreateHandler();
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> as the latest version of an archived entity.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        /// <param name="containingFolder">Folder that contains the archived entity.</param>
        /// <param name="version">The latest version of the archived entity.</param>
        /// <param name="fileVersions">The remaining versions of the archived entity.</param>
        private FileSystemInfoCache(FileSystemTraversor traversor, FileSystemInfoCache containingFolder, FileSystemInfoVersion version, List<FileSystemInfoVersion> fileVersions)
            : this(traversor)
        {
            // The latest-version constructor copies the chosen version's file wholesale, so this
            // instance reports that version's name, size and timestamps rather than those of the
            // metadata file it was mounted from.
            var file = version.File;
            Name = file.Name;
            AlternateName = file.AlternateName;
            FullName = file.FullName;
            Extension = file.Extension;
            Length = file.Length;
            Exists = file.Exists;
            Attributes = file.Attributes;
            CreationTime = file.CreationTime;
            CreationTimeUtc = file.CreationTimeUtc;
            LastWriteTime = file.LastWriteTime;
            LastWriteTimeUtc = file.LastWriteTimeUtc;
            LastAccessTime = file.LastAccessTime;
            LastAccessTimeUtc = file.LastAccessTimeUtc;
            _archiveEntity = file.ArchiveEntity;
            associatedProxyFile = file.associatedProxyFile;
            // Setting the containing folder path here is what lets LoadProperties find the
            // metadata file beside the content; without it LoadProperties logs a warning and
            // returns an empty dictionary.
            containingFolderPath = containingFolder.FullName;
            isLatestVersion = true;
            // The list passed in must already exclude the latest version, since the mount
            // strategies remove it before calling this constructor.
            this.fileVersions = fileVersions;
            useNativeFileSystemApi = file.UseNativeFileSystemApi;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> from a <see cref="FileInfo"/>.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        /// <param name="file">Instance of <see cref="FileInfo"/>.</param>
        public FileSystemInfoCache(FileSystemTraversor traversor, FileInfo file)
            : this(traversor)
        {
            Name = file.Name;
            // FileInfo exposes no short name, so AlternateName is left empty for managed-API
            // instances.
            AlternateName = string.Empty;
            FullName = file.FullName;
            Extension = file.Extension;
            Length = file.Length;
            Exists = file.Exists;
            Attributes = file.Attributes;
            CreationTime = file.CreationTime;
            CreationTimeUtc = file.CreationTimeUtc;
            LastWriteTime = file.LastWriteTime;
            LastWriteTimeUtc = file.LastWriteTimeUtc;
            LastAccessTime = file.LastAccessTime;
            LastAccessTimeUtc = file.LastAccessTimeUtc;
            useNativeFileSystemApi = false;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> from a <see cref="DirectoryInfo"/>.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        /// <param name="directory">Instance of <see cref="DirectoryInfo"/>.</param>
        public FileSystemInfoCache(FileSystemTraversor traversor, DirectoryInfo directory)
            : this(traversor)
        {
            Name = directory.Name;
            AlternateName = string.Empty;
            FullName = directory.FullName;
            Extension = directory.Extension;
            // Directories always report zero length, matching the native path in
            // PopulateFileSystemInfoWin32Attribute.
            Length = 0;
            Exists = directory.Exists;
            Attributes = directory.Attributes;
            CreationTime = directory.CreationTime;
            CreationTimeUtc = directory.CreationTimeUtc;
            LastWriteTime = directory.LastWriteTime;
            LastWriteTimeUtc = directory.LastWriteTimeUtc;
            LastAccessTime = directory.LastAccessTime;
            LastAccessTimeUtc = directory.LastAccessTimeUtc;
            useNativeFileSystemApi = false;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> from a path using the native file system API.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        /// <param name="filePath">Instance of <see cref="String"/>.</param>
        /// <param name="defaultAttribute">Instance of <see cref="System.IO.FileAttributes"/>. Default = <see cref="FileAttributes.Normal"/>.</param>
        public FileSystemInfoCache(FileSystemTraversor traversor, string filePath, FileAttributes defaultAttribute = FileAttributes.Normal)
            : this(traversor)
        {
            // When the path does not exist, Exists leaves attr unused and the caller's default
            // attribute decides whether the placeholder is treated as a file or a directory.
            var attr = defaultAttribute;
            if (FileSystemHelper.Exists(filePath, out attr))
            {
                FileSystemApi.WIN32_FIND_DATA win32FindData;
                // If the path is a long path, we must windows prefix it.
                var longPath = FileSystemHelper.NormalizeLongPath(filePath);
                // FindFirstFile on a bare drive root returns no entry for the root itself, so a
                // wildcard is appended and the first child's find data is read instead; the root's
                // own name, attributes and times are then read from the root directory itself.
                var isDriveRoot = FileSystemHelper.IsDriveRootDirectory(filePath, attr);
                if (isDriveRoot)
                {
                    if (longPath.EndsWith(@"\"))
                        longPath += @"*";
                    else
                        longPath += @"\*";
                }

                // The handle is only used to obtain the find data and is closed straight away; no
                // enumeration continues past the first match.
                using (var handle = FileSystemApi.FindFirstFile(longPath, out win32FindData))
                {
                    if (handle.IsInvalid)
                    {
                        var e = FileSystemHelper.GetExceptionFromWin32Error(Marshal.GetLastWin32Error(), "filePath");
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "Constructor", filePath, longPath, e.Message);
                        throw e;
                    }
                }

                Name = win32FindData.cFileName;
                AlternateName = win32FindData.cAlternate;
                // FullName keeps the caller's path, not the long-path-prefixed form, so later
                // comparisons and Path operations see the ordinary path.
                FullName = filePath;
                PopulateFileSystemInfoWin32Attribute(win32FindData);
                if (isDriveRoot)
                {
                    var rootDirectory = new DirectoryInfo(filePath);
                    Name = rootDirectory.Name;
                    AlternateName = string.Empty;
                    Extension = string.Empty;
                    Length = 0;
                    Attributes = rootDirectory.Attributes;
                    CreationTime = rootDirectory.CreationTime;
                    CreationTimeUtc = rootDirectory.CreationTimeUtc;
                    LastWriteTime = rootDirectory.LastWriteTime;
                    LastWriteTimeUtc = rootDirectory.LastWriteTimeUtc;
                    LastAccessTime = rootDirectory.LastAccessTime;
                    LastAccessTimeUtc = rootDirectory.LastAccessTimeUtc;
                }
            }
            else
                PopulateFileSystemInfoAttributes(filePath, defaultAttribute);
            // This is set even on the not-found branch, so a placeholder still reports the native
            // API as its source.
            useNativeFileSystemApi = true;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FileSystemInfoCache"/> from native find data.
        /// </summary>
        /// <param name="traversor">Instance of <see cref="FileSystemTraversor"/>.</param>
        /// <param name="path">Instance of <see cref="String"/>.</param>
        /// <param name="data">Instance of <see cref="FileSystemApi.WIN32_FIND_DATA"/>.</param>
        public FileSystemInfoCache(FileSystemTraversor traversor, string path, FileSystemApi.WIN32_FIND_DATA data)
            : this(traversor)
        {
            Name = data.cFileName;
            AlternateName = data.cAlternate;
            // The find data holds only the leaf name, so the full path is rebuilt from the
            // directory being enumerated.
            FullName = Path.Combine(path, Name);
            useNativeFileSystemApi = true;

            PopulateFileSystemInfoWin32Attribute(data);
        }

        /// <summary>
        /// Populates the <see cref="FileSystemInfoCache"/> with the Win32 attributes.
        /// </summary>
        /// <param name="data">Instance of <see cref="FileSystemApi.WIN32_FIND_DATA"/> </param>
        private void PopulateFileSystemInfoWin32Attribute(FileSystemApi.WIN32_FIND_DATA data)
        {
            // Extension includes the dot and is taken from the last one, e.g. "a.b.txt" gives
            // ".txt"; a name with no dot gives an empty string.
            var index = Name.LastIndexOf('.');
            Extension = index > -1 ? Name.Substring(index) : string.Empty;
            Attributes = (FileAttributes)data.dwFileAttributes;
            Exists = true;

            // The low half is cast to uint before combining so a value with its top bit set is not
            // sign-extended and does not overwrite the high 32 bits in the OR.
            uint creationTimeLowDateTime = (uint)data.ftCreationTime.dwLowDateTime; // Get the low-order 32 bits
            // Example: high 1 and low 0x80000000 give (1 << 32) | 0x80000000 = 6442450944 ticks of
            // 100 ns since 1601.
            long creationTimeFileTime = (((long)data.ftCreationTime.dwHighDateTime) << 32) | creationTimeLowDateTime; // Shift high order bits and combine them to ft_low

            CreationTime = DateTime.FromFileTime(creationTimeFileTime);
            CreationTimeUtc = DateTime.FromFileTimeUtc(creationTimeFileTime);

            uint lastWriteTimeLowDateTime = (uint)data.ftLastWriteTime.dwLowDateTime; // Get the low-order 32 bits
            long lastWriteTimeFileTime = (((long)data.ftLastWriteTime.dwHighDateTime) << 32) | (uint)data.ftLastWriteTime.dwLowDateTime; // Shift high order bits and combine them to ft_low

            LastWriteTime = DateTime.FromFileTime(lastWriteTimeFileTime);
            LastWriteTimeUtc = DateTime.FromFileTimeUtc(lastWriteTimeFileTime);

            uint lastAccessTimeLowDateTime = (uint)data.ftLastAccessTime.dwLowDateTime; // Get the low-order 32 bits
            long lastAccessTimeFileTime = (((long)data.ftLastAccessTime.dwHighDateTime) << 32) | lastAccessTimeLowDateTime; // Shift high order bits and combine them to ft_low

            LastAccessTime = DateTime.FromFileTime(lastAccessTimeFileTime);
            LastAccessTimeUtc = DateTime.FromFileTimeUtc(lastAccessTimeFileTime);
            // Directories carry no meaningful size in find data, so Length is forced to zero and
            // the size fields are ignored.
            if (IsDirectory)
            {
                Length = 0;
                return;
            }

            // Support for long path
            var nFileSizeLow = data.nFileSizeLow;
            var nFileSizeHigh = data.nFileSizeHigh;
            // The size is split into two 32-bit halves; the high half is scaled by 2^32, e.g. high
            // 1 and low 5 give 4294967301 bytes.
            Length = nFileSizeLow + (nFileSizeHigh * 4294967296L);// HEX formatted: ((long)lowsize) + (((long)highsize) * (((long)Int32.MaxValue) + 1))
        }

        /// <summary>
        /// Populates the <see cref="FileSystemInfoCache"/> with default attributes for a path that does not exist.
        /// </summary>
        /// <param name="filePath">Instance of <see cref="System.String"/> containing the path</param>
        /// <param name="defaultAttribute">Instance of <see cref="System.IO.FileAttributes"/>. Default = <see cref="FileAttributes.Normal"/>.</param>
        private void PopulateFileSystemInfoAttributes(string filePath, FileAttributes defaultAttribute = FileAttributes.Normal)
        {
            // With no backslash, LastIndexOf returns -1 and the whole path becomes the name.
            var lastBackslash = filePath.LastIndexOf('\\');
            Name = filePath.Substring(lastBackslash + 1);
            AlternateName = Name;
            FullName = filePath;

            var index = Name.LastIndexOf('.');
            Extension = index > -1 ? Name.Substring(index) : string.Empty;
            Attributes = defaultAttribute;
            Exists = false;

            // A missing path has no timestamps, so the current time stands in for all of them.
            CreationTime = DateTime.Now;
            CreationTimeUtc = DateTime.UtcNow;
            LastWriteTime = DateTime.Now;
            LastWriteTimeUtc = DateTime.UtcNow;
            LastAccessTime = DateTime.Now;
            LastAccessTimeUtc = DateTime.UtcNow;
            Length = 0;
        }

        /// <summary>
        /// Private method that maps FileAccess to native FileAccess.
        /// </summary>
        /// <param name="fileAccess">
        /// FileAccess to map
        /// </param>
        /// <returns>
        /// Returns mapped native FileAccess. 
        /// </returns>
        private FileSystemApi.FileAccess MapFileAccess(FileAccess fileAccess)
        {
            switch (fileAccess)
            {
                case FileAccess.Read:
                    return FileSystemApi.FileAccess.GenericRead;
                case FileAccess.Write:
                    return FileSystemApi.FileAccess.GenericWrite;
                case FileAccess.ReadWrite:
                    return FileSystemApi.FileAccess.GenericRead | FileSystemApi.FileAccess.GenericWrite;
                default:
                    // Only the three defined FileAccess values are mapped; any other value is
                    // rejected rather than opening with unintended rights.
                    throw new ArgumentOutOfRangeException(@"access");
            }
        }

        /// <summary>
        /// Gets a stream for the underlying file depending on FileMode,FileAcccess,FileShare,BufferSize,BufferOptions.
        /// </summary>
        /// <param name="fileMode">FileMode.</param>
        /// <param name="fileAccess">FileAccess.</param>
        /// <param name="fileShare">FileShare.</param>
        /// <param name="bufferSize">Buffer Size.</param>
        /// <param name="fileOptions">FileOptions.</param>
        /// <returns>Returns an instance of <see cref="FileStream"/>.</returns>
        private FileStream GetStream(FileMode fileMode, FileAccess fileAccess, FileShare fileShare, int bufferSize,
                                     FileOptions fileOptions)
        {
            // Non-positive buffer sizes would make FileStream throw, so they are replaced with
            // 1024.
            if (bufferSize <= 0)
            {
                bufferSize = 1024;
            }

            // We first normalize the long path as SafeFile will always call CheckVersion() and fail in case path too long.
            var lpFileName = FileSystemHelper.NormalizeLongPath(FullName);
            // We don't use "using" here as we must pass it to FileStream and it will handle the closing of the stream.
            FileSystemApi.FileAccess access = MapFileAccess(fileAccess);
            // The FileShare, FileMode and FileOptions enum values are passed straight through as
            // their numeric Win32 equivalents.
            Microsoft.Win32.SafeHandles.SafeFileHandle safeFileHandle = FileSystemApi.CreateFile(lpFileName, access, (uint)fileShare, IntPtr.Zero, (uint)fileMode, (uint)fileOptions, IntPtr.Zero);
            // An invalid handle is turned into a managed exception from the last Win32 error
            // before FileStream could take ownership of it.
            if (safeFileHandle.IsInvalid)
            {
                throw FileSystemHelper.GetExceptionFromLastWin32Error();
            }

            // The FileStream takes ownership of the handle, and its async flag must match
            // FILE_FLAG_OVERLAPPED in the options or I/O on the stream fails.
            return new FileStream(safeFileHandle, fileAccess, bufferSize,
                                  (fileOptions & FileOptions.Asynchronous) == FileOptions.Asynchronous);
        }

        /// <summary>
        /// Opens a file in read-only mode.
        /// </summary>
        /// <returns>Returns an instance of <see cref="FileStream"/>.</returns>
        public FileStream OpenRead()
        {
            // The global Product setting decides which API is used here, not this instance's own
            // useNativeFileSystemApi flag.
            if (Product.UseNativeFileSystemApi)
                return GetStream(FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1024, FileOptions.SequentialScan);
            return File.OpenRead(FullName);
        }

        private FileSystemInfoCache parent;
        private bool computedParent;

        /// <summary>
        /// Retrieves the parent directory of the current <see cref="FileSystemInfoCache"/>.
        /// </summary>
        private void ComputeParent()
        {
            if (!computedParent)
            {
                // The flag is set before computing so a root with no parent is not recomputed on
                // every Parent access; parent stays null then.
                computedParent = true;

                if (Product.UseNativeFileSystemApi)
                {
                    // Trailing backslashes are trimmed first so "C:\dir\" yields parent "C:", not
                    // "C:\dir".
                    var trimmedPath = FullName.TrimEnd(new char[] { '\\' });
                    var filePosition = trimmedPath.LastIndexOf('\\');
                    if (filePosition >= 0)
                        parent = new FileSystemInfoCache(traversor, trimmedPath.Substring(0, filePosition),
                            FileAttributes.Normal);
                    return;
                }

                var directoryInfo = new DirectoryInfo(FullName);
                if (directoryInfo.Parent != null)
                    parent = new FileSystemInfoCache(traversor, directoryInfo.Parent);
            }
        }

        /// <summary>
        /// Gets the name of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns a <see cref="String"/> containing the name of the <see cref="FileSystemInfoCache"/>.</returns>
        public string Name { get; set; }

        /// <summary>
        /// Gets the alternate name of <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns a <see cref="String"/> containing the alternate name of <see cref="FileSystemInfoCache"/>.</returns>
        public string AlternateName { get; private set; }

        /// <summary>
        /// Gets the file name with path of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns a <see cref="String"/> containing the name of the <see cref="FileSystemInfoCache"/>.</returns>
        public string FullName { get; private set; }

        /// <summary>
        /// Gets the file name extension of the specified <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns a <see cref="String"/> containing the extension of the specified <see cref="FileSystemInfoCache"/>.</returns>
        public string Extension { get; private set; }

        /// <summary>
        /// Gets the length of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns a <see cref="Int64"/> containing the length of the archive <see cref="FileSystemInfoCache"/>.</returns>
        public long Length { get; private set; }

        /// <summary>
        /// Gets a <see cref="Boolean"/> value indicating whether the file is a directory.
        /// </summary>
        public bool IsDirectory
        {
            get
            {
                return (Attributes & FileAttributes.Directory) == FileAttributes.Directory;
            }
        }

        /// <summary>
        /// Returns System File Checker result.
        /// </summary>
        /// <returns>
        /// Returns true if the <see cref="FileSystemInfoCache"/> is a System File that is not a drive root directory. 
        /// <br/>
        /// Otherwise, it returns false.
        /// </returns>
        public bool IsSystemFile
        {
            get
            {
                // Drive roots carry the System attribute, so they are excluded here to avoid
                // treating a whole drive as a system file.
                return (Attributes & FileAttributes.System) == FileAttributes.System && !IsDriveRootDirectory();
            }
        }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the creation date of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime CreationTime { get; private set; }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the creation date of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime CreationTimeUtc { get; private set; }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the last access date of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime LastAccessTime { get; private set; }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the last access date of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime LastAccessTimeUtc { get; private set; }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the last write date of <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime LastWriteTime { get; private set; }

        /// <summary>
        /// Gets a <see cref="System.DateTime"/> instance containing the last write date of <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public DateTime LastWriteTimeUtc { get; private set; }

        /// <summary>
        /// Gets an implementation of <see cref="bool"/> indicating if the file is exists.
        /// </summary>
        public bool Exists { get; private set; }

        /// <summary>
        /// Gets the FileAttributes of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns an instance of <see cref="FileAttributes"/> containing the attributes of the specified <see cref="FileSystemInfoCache"/> object.</returns>
        public FileAttributes Attributes { get; private set; }

        /// <summary>
        /// Retrieves the parent directory of specified <see cref="FileSystemInfoCache"/>.
        /// </summary>
        /// <returns>Returns an instance of <see cref="FileSystemInfoCache"/>.</returns>
        public FileSystemInfoCache Parent { get { ComputeParent(); return parent; } }

        /// <summary>
        /// One shared, already-scheduled delay task is reused so awaiting it costs no new task
        /// allocation per call.
        /// </summary>
        private static readonly Task delayTask = Task.Delay(1);
        /// <summary>
        /// Represents an instance of <see cref="Task"/> that doesn't return any result.
        /// </summary>
        public Task DelayTask { get { return delayTask; } }

        private string owner = string.Empty;
        /// <summary>
        /// Gets the Owner of the <see cref="FileSystemInfoCache"/>.
        /// </summary>
        public string Owner
        {
            get
            {
                // An empty result is not cached, so an item whose owner cannot be resolved is
                // looked up again on every access.
                if (string.IsNullOrEmpty(owner))
                {
                    owner = GetFileOwner();
                }

                return owner;
            }
        }
        /// <summary>
        /// Gets the file/folder owner of the <see cref="FileSystemInfoCache"/>
        /// </summary>
        /// <returns>Returns a <see cref="String"/> containing the name of the owner of the file system element.</returns>
        private string GetFileOwner()
        {
            var ownerName = string.Empty;
            IdentityReference userIdentity = null;

            if (Product.UseNativeFileSystemApi)
            {
                // The native helper resolves the owner for files and directories alike, so no
                // directory branch is needed on this path.
                userIdentity = FileSystemHelper.GetOwner(FullName);
            }
            else if (IsDirectory)
            {
                var directoryInfo = new DirectoryInfo(FullName);
                var directorySecurity =
                    directoryInfo.GetAccessControl(AccessControlSections.Owner);
                // Requesting only the Owner section avoids needing rights to read the full ACL.
                userIdentity =
                    directorySecurity.GetOwner(typeof(NTAccount));
            }
            else
            {
                var fileInfo = new FileInfo(FullName);
                var fileSecurity =
                    File.GetAccessControl(fileInfo.FullName, AccessControlSections.Owner);
                userIdentity =
                    fileSecurity.GetOwner(typeof(NTAccount));
            }

            // An identity with a blank value is treated as no owner and yields an empty string.
            if (userIdentity != null && !string.IsNullOrWhiteSpace(userIdentity.Value))
            {
                ownerName = userIdentity.Value;
            }

            return ownerName;
        }

        private FileSystemSecurity fileSystemSecurity;

        /// <summary>
        /// Retrieves an instance of FileSystemSecurity[.common.ABSTRACT] object corresponding to the file system element.
        /// </summary>
        /// <returns>Instance of <see cref="FileSystemSecurity"/> that represents the ACL corresponding to the file or
        /// directory.</returns>
        public FileSystemSecurity GetAccessControl()
        {
            // The security descriptor is read once and cached for the lifetime of this instance;
            // later changes on disk are not seen.
            if (fileSystemSecurity == null)
            {
                if (Product.UseNativeFileSystemApi)
                    fileSystemSecurity = FileSystemHelper.GetAccessControl(FullName, IsDirectory);
                else if (IsDirectory) fileSystemSecurity = Directory.GetAccessControl(FullName);
                else fileSystemSecurity = File.GetAccessControl(FullName);
            }

            return fileSystemSecurity;
        }

        #region GetListVersionHive

        private Lazy<bool> isListVersionHive;

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating whether the item is a list item version hive.
        /// </summary>
        public bool IsListVersionHive
        {
            get
            {
                return isListVersionHive.Value;
            }
        }

        #endregion

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating whether the native file system API was used to read the item.
        /// </summary>
        public bool UseNativeFileSystemApi
        {
            get
            {
                return useNativeFileSystemApi;
            }
        }

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating whether the item is the latest version of an archived entity.
        /// </summary>
        public bool IsLatestVersion
        {
            get
            {
                return isLatestVersion;
            }
        }

        /// <summary>
        /// Gets the remaining versions of the archived entity.
        /// </summary>
        public IList<FileSystemInfoVersion> FileVersions
        {
            get
            {
                return fileVersions;
            }
        }

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating whether the file is a proxy (.metadata) file.
        /// </summary>
        public bool IsProxyFile
        {
            get
            {
                // Version-history sidecars also end in ".metadata" but are not proxies, so
                // ".versions.metadata" is excluded; directories named like proxies are excluded
                // too.
                return Name.EndsWith(".metadata", StringComparison.InvariantCultureIgnoreCase) &&
                       !Name.EndsWith(".versions.metadata", StringComparison.InvariantCultureIgnoreCase) &&
                       !IsDirectory;
            }
        }

        /// <summary>
        /// Gets the proxy file the archived entity was mounted from.
        /// </summary>
        public FileSystemInfoCache AssociatedProxyFile
        {
            get
            {
                return associatedProxyFile;
            }
        }

        private void SetAssociatedProxyFile(FileSystemInfoCache proxyFile)
        {
            associatedProxyFile = proxyFile;
        }

        private void SetParentFolder(FileSystemInfoCache parentFolder)
        {
            containingFolderPath = parentFolder.FullName;
        }

        private void SetArchiveEntity(FileSystemArchiveEntity archiveEntity)
        {
            _archiveEntity = archiveEntity;
        }

        private void SetContainingList(FileSystemInfoCache file)
        {
            _containingList = file.ContainingList;
        }

        /// <summary>
        /// Gets the title of a list item version hive, or the provided value for any other item.
        /// </summary>
        /// <param name="value">Value returned when the item is not a list item version hive.</param>
        /// <returns>Returns the title.</returns>
        public string GetTitleValue(string value)
        {
            var chkInt = 0;

            // Every ".metadata" occurrence is removed, so "00000012.metadata" becomes "00000012".
            string dirName = Name.Replace(".metadata", "");

            // The name must round-trip through eight-digit zero padding, so "00000012" qualifies
            // but "12" or "000000012" do not.
            if (Int32.TryParse(dirName, out chkInt) && string.Equals(dirName, string.Format("{0:00000000}", chkInt), StringComparison.InvariantCultureIgnoreCase))
            {
                // This blocks on the lazy properties load; if there is no Title key, TryGetValue
                // sets value to null and null is returned, not the caller's value.
                Properties.Result.TryGetValue("Title", out value);
                return value;
            }

            return value;
        }

        /// <summary>
        /// Returns true when the name is an eight digit item folder (with or without .metadata) 
        /// and a matching .metadata file exists beside it.
        /// </summary>
        private bool GetListVersionHive()
        {
            try
            {
                var chkInt = 0;

                string dirName = Name.Replace(".metadata", "");

                // Besides the eight-digit name, a sibling "<FullName>.metadata" must exist; for a
                // name already ending in ".metadata" this looks for a double-suffixed file.
                if (dirName.Length >= 8 && Int32.TryParse(dirName, out chkInt) && string.Equals(dirName, string.Format("{0:00000000}", chkInt), StringComparison.InvariantCultureIgnoreCase) && File.Exists(FullName + ".metadata"))
                    return true;
            }
            catch (Exception ex)
            {
                // Any failure, including an I/O error on the existence check, is logged and
                // reported as not a hive.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetListVersionHive", ex.Message);
            }

            return false;
        }

        /// <summary>
        /// Gets the attachments related to item age
        /// </summary>
        /// <returns>Returns a <see cref="List{String}"/> containing the names of attachments.</returns>
        private List<string> GetAttachments()
        {
            var attachments = new List<string>();

            // Get the directory path
            var directoryPath = FullName.Replace(".metadata", "");

            try
            {
                // Get the subdirectories of the specified directory.
                if (Directory.Exists(directoryPath))
                {
                    foreach (var file in Directory.EnumerateFiles(directoryPath, "*"))
                    {
                        attachments.Add(file);
                    }
                    // Only files directly in that folder are listed, as full paths; subfolders are
                    // not searched.
                    return attachments;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetAttachments", ex.Message);
            }

            // A missing folder or a listing error both yield an empty list rather than null.
            return attachments;
        }

        #region GetProperties
        private Task<Dictionary<string, string>> GetPropertiesAsync()
        {
            // The load runs on the thread pool so awaiting Properties does not block the caller on
            // file I/O.
            return Task.Run(new Func<Dictionary<string, string>>(LoadProperties));
        }

        private Dictionary<string, string> GetProperties(string filePath)
        {
            Dictionary<string, string> _properties = new Dictionary<string, string>();

            string key = string.Empty, value = string.Empty, valueType = string.Empty;
            try
            {
                // The list's recorded server protocol decides the file format; any value other
                // than "Rest" or "Soap" returns an empty dictionary.
                var list = traversor.ContainingList.ListMetadata;
                //REST IMPL
                if (list.ServerProtocolName == "Rest")
                {
                    using (var stream = fileSystemHandler.OpenFile(filePath))
                    {
                        var xPathDoc = new XPathDocument(stream);
                        var m_entryNodes = xPathDoc.CreateNavigator()
                            .Select("//m:properties", SPClaimsContext.DefaultNamespaces);

                        // A REST export normally holds two m:properties blocks; any other count
                        // means names must be XML-decoded from the start.
                        bool isAttachmentOrUniqueName = m_entryNodes.Count != 2;

                        foreach (
                            XPathNavigator nav in m_entryNodes)
                        {
                            // Each property is parsed in its own try, so one malformed value is
                            // logged and skipped without losing the rest.
                            try
                            {
                                foreach
                                (XPathNavigator propertyNavigator in
                                    nav.SelectChildren(XPathNodeType.All))
                                {
                                    try
                                    {
                                        key = propertyNavigator.Name;
                                        value = string.Empty;
                                        valueType = string.Empty;

                                        // The value node is looked up by name under the properties
                                        // block, which returns the first child with that name.
                                        var node = nav.SelectSingleNode(key, SPClaimsContext.DefaultNamespaces);//this will lead the right side 'value' based on the key
                                        XmlDocument xml = new XmlDocument();
                                        xml.LoadXml(node.OuterXml);

                                        XmlElement root = xml.DocumentElement;
                                        //because we need to check the namespace of the node sometimes, not only the value
                                        if (root.HasAttribute("m:type"))
                                        {
                                            // The m:type attribute, not the element text, decides
                                            // how a structured value is flattened.
                                            valueType = root?.Attributes["m:type"].Value;
                                        }

                                        if (valueType == "Collection(SP.Taxonomy.TaxonomyFieldValue)")
                                        {
                                            foreach (XPathNavigator navigator in
                                                propertyNavigator.Select("d:element", SPClaimsContext.DefaultNamespaces))
                                            {
                                                string id =
                                                    navigator.SelectSingleNode("d:WssId", SPClaimsContext.DefaultNamespaces)
                                                        .Value;
                                                string termGuid =
                                                    navigator.SelectSingleNode("d:TermGuid", SPClaimsContext.DefaultNamespaces)
                                                        .Value;
                                                string tvLabel =
                                                    navigator.SelectSingleNode("d:Label", SPClaimsContext.DefaultNamespaces).Value;

                                                // Managed metadata collections are flattened to the
                                                // "WssId;#TermGuid;Label;#" form per term,
                                                // concatenated, e.g. "5;#guid;Red;#6;#guid;Blue;#".
                                                value += id + ";#" + termGuid + ";" + tvLabel + ";#";
                                            }
                                        }
                                        else if (valueType == "SP.Taxonomy.TaxonomyFieldValue")
                                        {
                                            // REST
                                            string id =
                                                propertyNavigator.SelectSingleNode("d:WssId", SPClaimsContext.DefaultNamespaces)
                                                    .Value;
                                            string termGuid =
                                                propertyNavigator.SelectSingleNode("d:TermGuid",
                                                    SPClaimsContext.DefaultNamespaces).Value;
                                            string tvLabel =
                                                propertyNavigator.SelectSingleNode("d:Label", SPClaimsContext.DefaultNamespaces).Value;

                                            value = id + ";#" + termGuid + ";" + tvLabel + ";#";
                                        }
                                        else if (valueType == "SP.FieldUrlValue")
                                        {
                                            string description = propertyNavigator.SelectSingleNode("d:Description",
                                                SPClaimsContext.DefaultNamespaces).Value;
                                            string url =
                                                propertyNavigator.SelectSingleNode("d:Url", SPClaimsContext.DefaultNamespaces)
                                                    .Value;

                                            value = description + " " + url;
                                        }
                                        else
                                        {
                                            var multiValueChildrenNodes =
                                                propertyNavigator.Select("d:element",
                                                    SPClaimsContext.DefaultNamespaces);
                                            if (multiValueChildrenNodes.Count > 0)
                                            {
                                                foreach (XPathNavigator navigator in multiValueChildrenNodes)
                                                {
                                                    // Multi-value fields are joined with ";", e.g.
                                                    // elements "A" and "B" give "A;B".
                                                    value = string.IsNullOrEmpty(value)
                                                        ? navigator.Value
                                                        : value + ";" + navigator.Value;
                                                }
                                            }
                                            else if (key == "d:OData__ModerationStatus")
                                            {
                                                value = propertyNavigator.Value;
                                                // The numeric moderation status is mapped to its
                                                // name; unknown codes are kept as the raw number.
                                                if (value == "0")
                                                {
                                                    value = "Approved";
                                                }
                                                else if (value == "1")
                                                {
                                                    value = "Rejected";
                                                }
                                                else if (value == "2")
                                                {
                                                    value = "Pending";
                                                }
                                                else
                                                    value = propertyNavigator.Value;
                                            }
                                            else
                                                value = propertyNavigator.Value; // For rest the value and namespace are inner text and outter text.
                                        }

                                        // The "d:OData_" prefix check must come first, since plain
                                        // "d:" removal would leave "OData_" on names such as
                                        // OData__ModerationStatus.
                                        key = key.StartsWith("d:OData_") ? key.Replace("d:OData_", "") : key.Replace("d:", "");
                                        if (isAttachmentOrUniqueName)
                                            key = XmlConvert.DecodeName(key);
                                        // First occurrence wins, so a key repeated in a later
                                        // properties block does not overwrite the earlier value.
                                        if (!_properties.ContainsKey(key))
                                        {
                                            _properties.Add(key, value);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetProperties", "Inner navigator", key, ex.Message);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetProperties", ex.Message);
                            }
                            finally
                            {
                                // After the first properties block, all later blocks have their
                                // names XML-decoded regardless of the initial count.
                                isAttachmentOrUniqueName = true;
                            }
                        }
                    }
                }
                //SOAP IMPL
                else if (list.ServerProtocolName == "Soap")
                {
                    using (var stream = fileSystemHandler.OpenFile(filePath))
                    {
                        var xmlDoc = new XmlDocument();
                        xmlDoc.Load(stream);
                        XmlNamespaceManager mgr = new XmlNamespaceManager(new NameTable());
                        mgr.AddNamespace("rs", "urn:schemas-microsoft-com:rowset");
                        mgr.AddNamespace("z", "#RowsetSchema");

                        // Only the first z:row is read; its attributes are the item's fields.
                        foreach (XmlAttribute attr in xmlDoc.SelectSingleNode("//rs:data/z:row", mgr).Attributes)
                        {
                            try
                            {
                                key = attr.Name;
                                value = attr.Value;

                                // The "ows_" prefix is removed so keys match the REST names, e.g.
                                // "ows_Title" becomes "Title".
                                key = key.StartsWith("ows_") ? key.Replace("ows_", "") : key;

                                // Add throws on a duplicate key; that attribute is logged and
                                // skipped, keeping the first value.
                                _properties.Add(key, value);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetProperties", "Soap", key, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetProperties", "Soap", key, ex.Message);
            }
            return _properties;
        }

        private Dictionary<string, string> LoadProperties()
        {
            Dictionary<string, string> result = new Dictionary<string, string>();

            // Items under a team are chat messages stored as JSON, not SharePoint metadata, and
            // yield one entry: sender display name to message body.
            if (parentTeam != null)
            {
                if (!IsDirectory)
                {
                    try
                    {
                        using (var stream = fileSystemHandler.OpenFile(FullName))
                        using (var streamReader = new StreamReader(stream))
                        using (var jsonReader = new JsonTextReader(streamReader))
                        {
                            dynamic message = (JObject)JToken.ReadFrom(jsonReader);
                            string key = message?.from?.user?.displayName;
                            string value = message?.body?.content;
                            // A message with no sender name gives a null key, which Add rejects;
                            // that is caught and logged and the result stays empty.
                            result.Add(key, value);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetPropertiesAsync", "Teams properties not loaded properly.", ex.Message);
                    }
                }
            }
            else
            {
                // Only mounted archive entities have a containing folder path, so ordinary files
                // get no properties.
                if (string.IsNullOrWhiteSpace(containingFolderPath))
                {
                    ErrorLogger.GetInstance().WriteWarning(Guid.Empty, "FileSystemInfoCache", "GetPropertiesAsync", "No proxy file provided", FullName);
                    return result;
                }

                try
                {
                    if (IsLatestVersion)
                    {
                        // The latest version reads the entity's main metadata file in the
                        // containing folder.
                        string metadataFilePath = containingFolderPath + "\\" + ArchiveEntity.MetadataFileName;
                        result = GetProperties(metadataFilePath);
                    }
                    else
                    {
                        string name = string.Empty;
                        string value = string.Empty;
                        string versionMetadataFilePath = containingFolderPath + "\\" + ArchiveEntity.VersionMetadataFileName;
                        using (var stream = fileSystemHandler.OpenFile(versionMetadataFilePath))
                        {
                            var xPathDoc = new XPathDocument(stream);
                            foreach (XPathNavigator propertiesNode in xPathDoc.CreateNavigator().Select("//Properties", SPClaimsContext.DefaultNamespaces))
                            {
                                try
                                {
                                    // The XPath starts with "//", so it searches the whole
                                    // document, not just this Properties node, and picks
                                    // properties tagged with this entity's version label.
                                    foreach (XPathNavigator propertyNode in propertiesNode.Select("//Property[@Version = '" + ArchiveEntity.VersionLabel + "']"))
                                    {
                                        try
                                        {
                                            name = propertyNode.GetAttribute("Name", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                            value = propertyNode.GetAttribute("Value", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                            // Add throws on a duplicate name; that property is
                                            // logged and the first value kept.
                                            result.Add(name, value);
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetPropertiesAsync", "Versions Inner Navigation", ArchiveEntity.VersionLabel, name, ex.Message);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetPropertiesAsync", ArchiveEntity.VersionLabel, ex.Message);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetPropertiesAsync", ex.Message);
                }
            }

            return result;
        }
        #endregion

        private ArchiveListCache _containingList = null;
        public ArchiveListCache ContainingList { get => _containingList; }

        /// <summary>
        /// Gets the web that contains the item.
        /// </summary>
        public ArchiveWebCache ParentWeb
        {
            get { return parentWeb; }
        }

        /// <summary>
        /// Gets the team that contains the item.
        /// </summary>
        public ArchiveTeamCache ParentTeam
        {
            get { return parentTeam; }
        }

        /// <summary>
        /// Gets the channel that contains the item.
        /// </summary>
        public ArchiveChannelCache ContainingChannel
        {
            get { return containingChannel; }
        }

        private FileSystemArchiveEntity _archiveEntity;
        /// <summary>
        /// Represents an instance of <see cref="FileSystemArchiveEntity"/>.
        /// </summary>
        public FileSystemArchiveEntity ArchiveEntity
        {
            get { return _archiveEntity; }
        }

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating if the underlying file is an archive entity.
        /// </summary>
        public bool IsArchiveEntity
        {
            get
            {
                return _archiveEntity != null;
            }
        }

        private AsyncLazy<List<string>> attachments;
        /// <summary>
        /// Represens an instance of <see cref="List{String}"/> containing the attachments of the archive entity as a lambda function.
        /// </summary>
        public Task<List<string>> Attachments
        {
            get
            {
                return attachments.Value;
            }
        }

        /// <summary>
        /// Represents an instance of <see cref="AsyncLazy{T}"/> that take advantage of the fact that there may be multiple threads 
        /// attempting to read properties file simultaneously to defer the cost of doing it until it is needed.
        /// </summary>
        AsyncLazy<Dictionary<string, string>> properties;
        /// <summary>
        /// Represents an instance of <see cref="Dictionary{String, String}"/> containing the properties of the file as a lambda function.
        /// </summary>
        public Task<Dictionary<string, string>> Properties
        {
            get
            {
                return properties.Value;
            }
        }

        private readonly FileSystemTraversor traversor;
        /// <summary>
        /// Gets an implementation of <see cref="FileSystemTraversor"/> containing the target file.
        /// </summary>
        public FileSystemTraversor Traversor
        {
            get
            {
                return traversor;
            }
        }

        /// <summary>
        /// Gets a <see cref="bool"/> value indicating whether the directory is the root directory of a logical drive.
        /// </summary>
        private bool IsDriveRootDirectory()
        {
            if (!IsDirectory)
            {
                return false;
            }

            try
            {
                foreach (var drive in Directory.GetLogicalDrives())
                {
                    var driveInfo = new DriveInfo(drive);
                    var rootDirectory = driveInfo.RootDirectory.FullName;
                    // The comparison is case-insensitive and needs the trailing backslash, so
                    // "C:\" matches but "C:" does not.
                    if (FullName.Equals(rootDirectory, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "IsDriveRootDirectory", ex.Message);
            }

            return false;
        }
    }
}
