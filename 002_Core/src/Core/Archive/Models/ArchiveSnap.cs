/*
 * Wraps one timestamp-named snapshot folder inside an archive repository. The constructor accepts
 * only a directory whose name parses exactly as a UTC stamp in yyyyMMdd-HHmmss form. When it does,
 * the constructor derives the settings, lock and logs paths and sets up deferred loaders for the
 * Detail.xml settings and the total file size. Otherwise IsValidSnap stays false and every path,
 * loader and folder cache stays null, so callers should check IsValidSnap before reading other
 * members.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Core.FileSystem;
using Core.Utilities;

namespace Core.Archive.Models
{
	public sealed class ArchiveSnap
	{
		/// <summary>
		/// Set only inside the successful parse branch, together with all the path fields, so it
		/// tells whether those fields hold values.
		/// </summary>
		private readonly bool isValidSnap;
		private readonly DateTime snapTime;

		private readonly string snapName;
		private readonly string snapFolderPath;
		private readonly string snapSettingsFolderPath;
		private readonly string snapSettingsFilePath;
		private readonly string snapLogsFolderPath;
		private readonly string snapLockFilePath;

		private readonly FileSystemInfoCache snapTimestampFolder;

		private readonly ArchiveRepository containingRepo;

		private Lazy<ArchiveSettings> _archiveSnapSettings;
		private AsyncLazy<long> _archiveSnapSize;




		public ArchiveSnap(ArchiveRepository containingRepo, FileSystemInfoCache timestampFolder)
		{
			this.containingRepo = containingRepo;

			if (timestampFolder.IsDirectory)
			{
				snapName = timestampFolder.Name;
				// The name is read as UTC and the result kept as UTC, then converted to local time
				// below; any other layout or extra characters fail the exact parse and leave the
				// snap invalid.
				if (DateTime.TryParseExact(snapName, "yyyyMMdd-HHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal,
						out snapTime))
				{
					snapTime = snapTime.ToLocalTime();

					isValidSnap = true;
					snapFolderPath = timestampFolder.FullName;
					snapSettingsFolderPath = Path.Combine(snapFolderPath, "Settings");
					snapSettingsFilePath = Path.Combine(snapSettingsFolderPath, "Detail.xml");
					snapLockFilePath = Path.Combine(snapSettingsFolderPath, "Detail~1.lock");
					snapLogsFolderPath = Path.Combine(snapFolderPath, "Logs");

					// With PublicationOnly, concurrent first reads may each deserialize but only
					// one result is kept, and a thrown exception is not cached, so a later read
					// tries again.
					_archiveSnapSettings = new Lazy<ArchiveSettings>(() => XmlSerializationManager<ArchiveSettings>.Deserialize(snapSettingsFilePath), LazyThreadSafetyMode.PublicationOnly);

					_archiveSnapSize = new AsyncLazy<long>(() => CalculateRepoSizeOnDiskAsync(), LazyThreadSafetyMode.PublicationOnly);

					var fileSysinfoProvider = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
					snapTimestampFolder = fileSysinfoProvider.CreateDirectoryCache(snapFolderPath);
				}
			}
		}

		public bool IsValidSnap => isValidSnap;
		public DateTime SnapTime => snapTime;

		public string SnapName => snapName;
		public string SnapFolderPath => snapFolderPath;
		public string SnapSettingsFolderPath => snapSettingsFolderPath;
		public string SnapLogsFolderPath => snapLogsFolderPath;
		public string SnapLockFilePath => snapLockFilePath;

		public ArchiveSettings SnapSettings => _archiveSnapSettings.Value;
		public Task<long> SnapSize => _archiveSnapSize.Value;
		public FileSystemInfoCache SnapFolder => snapTimestampFolder;
		public ArchiveRepository ContainingRepo => containingRepo;


		/// <summary>
		/// Opens an ExclusiveLockFile on the lock path, reads its IsLocked state and disposes it
		/// right away; any exception is logged and reported as not locked.
		/// </summary>
		public bool IsLocked()
		{
			try
			{
				using var lockFile = new ExclusiveLockFile(snapLockFilePath);
				return lockFile.IsLocked;
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ArchiveRepository), nameof(IsLocked), ex.Message);
			}
			return false;
		}


		/// <summary>
		/// Runs the walk on the thread pool and adds up the Length of every file under the snap
		/// folder recursively, skipping directory entries; on error the sum counted so far is
		/// returned after logging.
		/// </summary>
		private Task<long> CalculateRepoSizeOnDiskAsync()
		{
			return Task.Run(async () =>
			{
				long sizeOnDisk = 0;
				try
				{
					var ioTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
					// One completed Continue task is reused for every callback instead of creating
					// a task per entry.
					var callBackResultTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);
					await ioTraversor.TraverseAsync(snapFolderPath, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
						(dirInfo, dirPath, fileName) =>
						{
							if (!dirInfo.IsDirectory)
							{
								sizeOnDisk += dirInfo.Length;
							}
							return callBackResultTask;
						},
						"*.*"
					);
				}
				catch (Exception ex)
				{
					Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(ArchiveSnap), nameof(CalculateRepoSizeOnDiskAsync), snapName ?? "No name",
						snapFolderPath ?? "No snap folder path", ex.Message);
				}
				return sizeOnDisk;
			});
		}
	}
}
