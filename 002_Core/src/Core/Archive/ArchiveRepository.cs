using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Core.Archive.Models;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;
using Pelvera.SharePoint.Core.Utilities;
namespace Core.Archive
{
    /// <summary>
    /// Archive repository model
    /// </summary>
    /// <remarks>Internal representation of a virtual folder used for Archival</remarks>
    public sealed class ArchiveRepository
    {
        #region Properties

        /// <summary>
        /// Archive Name
        /// </summary>
        public string Name => name;
        
        /// <summary>
        /// configured settings.
        /// </summary>
        public ArchiveSettings ArchiveSettings=> settings.Value;

        /// <summary>
        /// Repository snaps
        /// </summary>
        public Task<List<ArchiveSnap>> Snaps => snaps.Value;

        /// <summary>
        /// Repository folder representation
        /// </summary>
        public FileSystemInfoCache RepoFolder => repoFolder;
        
        /// <summary>
        /// Repository folder path
        /// </summary>
        public string RepoFolderPath => repoFolderPath;

        /// <summary>
        /// Repo settings folder
        /// </summary>
        public string RepoSettingsFolderPath => repoSettingsFolderPath;

        /// <summary>
        /// Repository lock file path
        /// </summary>
        public string RepoLockFilePath => concurrentLockFile;
        #endregion

        #region Fields

        /// <summary>
        /// Archive Repository folder name
        /// </summary>
        private readonly string name;

        /// <summary>
        /// internal repo mapping.
        /// </summary>
        private readonly string repoFolderPath;
        /// <summary>
        /// repo settings folder path 
        /// </summary>
        private readonly string repoSettingsFolderPath;
        /// <summary>
        /// Configuration file path.
        /// </summary>
        private readonly string settingsFilePath;

        /// <summary>
        /// Concurrent config lock file path
        /// </summary>
        private readonly string concurrentLockFile;

        /// <summary>
        /// repo folder representation.
        /// </summary>
        private readonly FileSystemInfoCache repoFolder;

        /// <summary>
        /// settings configuration.
        /// </summary>
        private Lazy<ArchiveSettings> settings;

        /// <summary>
        /// Snaps representation of the configured repository
        /// </summary>
        private AsyncLazy<List<ArchiveSnap>> snaps;
        /// <summary>
        /// File System Handler
        /// </summary>
        private readonly FileSystemHandler _fileHandler;


        #endregion

        #region Constructors

        /// <summary>
        /// Initializes an instance of <see cref="ArchiveRepository"/>
        /// </summary>
        /// <param name="name">Name of archive repository</param>
        
        public ArchiveRepository(string name) 
        {
            _fileHandler = FileSystemHandler.CreateHandler();
            this.name = name;
            // Every repository is a folder named after the repository under the common archive
            // folder, and its settings and lock file sit in a "Settings" subfolder beneath it.
            this.repoFolderPath = System.IO.Path.Combine(Product.CommonArchiveRepositoryFolderPath, name);
               
                this.repoSettingsFolderPath = System.IO.Path.Combine(this.repoFolderPath, "Settings");
                this.settingsFilePath = System.IO.Path.Combine(this.repoSettingsFolderPath, "Detail.xml");
                this.concurrentLockFile = System.IO.Path.Combine(this.repoSettingsFolderPath, "Detail~1.lock");
            // Settings are read only when first asked for. With PublicationOnly, racing threads
            // may each read the file, but all of them see one result, and a failed read is retried
            // on the next access instead of being cached.
            this.settings = new Lazy<ArchiveSettings>(() => { return XmlSerializationManager<ArchiveSettings>.Deserialize(this.settingsFilePath); }, LazyThreadSafetyMode.PublicationOnly);

            // Snapshots are mounted only on first use of Snaps, with the same PublicationOnly rule
            // as the settings.
            this.snaps = new AsyncLazy<List<ArchiveSnap>>(() => { return MountSnapsAsync(); }, LazyThreadSafetyMode.PublicationOnly);   
            FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            this.repoFolder = traversor.CreateDirectoryCache(this.repoFolderPath);
        }
        #endregion
        #region Methods



        /// <summary>
        /// Creates the archive repo in storage.
        /// </summary>
        /// <param name="settings">Archive settings</param>
        /// <returns>Result of the repo creation</returns>

        public RepoCreationResult CreateRepo(ArchiveSettings settings)
        {
            // An existing folder is never reused or overwritten; it gives a failure result with
            // empty remarks.
            if (!_fileHandler.Exists(repoFolderPath))
            {
                // The common parent folder is created first, so the first repository can be made
                // on a fresh install.
                _fileHandler.CreateDirectory(Product.CommonArchiveRepositoryFolderPath);
                // Only a failure to create the repository folder itself is reported, and it is
                // reported as access denied.
                if (!_fileHandler.CreateDirectory(this.repoFolderPath))
                {
                    return new RepoCreationResult() { IsSuccessStatusCode = false, StatusCode = -1, Status = "Repo not created", Remarks = "Access is denied" };
                }
                _fileHandler.CreateDirectory(this.repoSettingsFolderPath);

                // The settings file is written last, once its folder exists, so Detail.xml only
                // ever appears inside a complete layout.
                XmlSerializationManager<ArchiveSettings>.Serialize(settings, settingsFilePath);
                return new RepoCreationResult() { IsSuccessStatusCode = true, StatusCode = 100, Status = "Repo created" };
            }
            else                                                                                                                                                                                                                  
            {
                return new RepoCreationResult() { IsSuccessStatusCode = false, StatusCode = -1, Status = "Repo not created", Remarks = string.Empty };
            }
        }
        /// <summary>
        /// Enumerates the directories in the fixed configuration
        /// </summary>
        /// <param name="repoCallback">Event Handler to notify each repo</param>
        public static async Task EnumerateReposAsync( Action<ArchiveRepository> repoCallback)
        {
            FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

            // One completed Continue task is shared by every callback, so no new task is made for
            // each folder.
            Task<FileSystemTraversalCallbackResult> callBackResultTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);

            await traversor.TraverseAsync(Product.CommonArchiveRepositoryFolderPath, FileSystemTraversalOption.Folders, (cache, url, literal) =>
            {
                // Every subfolder of the common folder is reported as a repository, whether or not
                // it holds a settings file.
                repoCallback?.Invoke(new ArchiveRepository(cache.Name));
                return callBackResultTask;
            }, "*.*");
        }

        /// <summary>
        /// Only folders that ArchiveSnap accepts as valid snapshots are returned; an empty list
        /// means the repository has none.
        /// </summary>
        public async Task<List<ArchiveSnap>> MountSnapsAsync()
        {
            List<ArchiveSnap> snaps = new List<ArchiveSnap>();
            FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

            Task<FileSystemTraversalCallbackResult> callBackResultTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);

            await traversor.TraverseAsync(repoFolderPath, FileSystemTraversalOption.Folders, (cache, url, literal) =>
            {
                    var snap = new ArchiveSnap(this, cache);
                    if (snap.IsValidSnap)
                    {
                        snaps.Add(snap);
                    }
                return callBackResultTask;
            }, "*.*");

            return snaps;
        }

        public void CommenceArchive()
        {
            // The name is quoted so that a repository name with spaces reaches the job process as
            // a single argument.
            CommenceJob(name.DoubleQuoted());
        }

        /// <summary>
        /// Launches the archiver job process
        /// </summary>
        /// <param name="argument"></param>
        public static void CommenceJob(string argument)
        {
            // The job executable is expected to sit beside the running executable.
            string MainPath = Path.Combine(Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName), "Core.exe");
            System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo()
            {
                FileName = MainPath,
                Arguments = argument,
                Verb = "Open"
            };

            System.Diagnostics.Process cmdProcess = new System.Diagnostics.Process
            {
                StartInfo = startInfo
            };

            cmdProcess.Start();
        }

        /// <summary>
        /// Reloads the underlying archive repository settings
        /// </summary>

        public void Reload()
        {
            // Replacing both lazies discards the cached values, so the next access reads
            // Detail.xml and the snapshot folders again.
            this.settings = new Lazy<ArchiveSettings>(() => { return XmlSerializationManager<ArchiveSettings>.Deserialize(this.settingsFilePath); }, LazyThreadSafetyMode.PublicationOnly);

            this.snaps = new AsyncLazy<List<ArchiveSnap>>(() => { return MountSnapsAsync(); }, LazyThreadSafetyMode.PublicationOnly);

        }

        /// <summary>
        /// Exists to check if repo is found
        /// </summary>

        public bool Exists()
        {
            return _fileHandler.Exists(repoFolderPath);
        }


        /// <summary>
        /// Checks whether the repository lock file is held
        /// </summary>
        /// <returns>True if locked, otherwise False</returns>
        public bool IsLocked()
        {
            try
            {
                // The lock file is probed by opening it exclusively and released again at once by
                // the using block.
                using (ExclusiveLockFile concurrentFileLock = new ExclusiveLockFile(concurrentLockFile))
                {
                   return concurrentFileLock.IsLocked;
                }
            }

            catch (Exception e)
            {
                ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveRepository", "IsLocked", e.Message);
            }

     
            // If probing fails for any reason, the repository is reported as not locked.
            return false;
        }
        #endregion
    }
}
