/*
 * Holds the live counters of a running restore as plain long fields that other code in the
 * assembly updates. Each counter is exposed through a Total property that reads it with
 * Interlocked.Read. A plain read of a 64-bit value can tear on a 32-bit process; Interlocked.Read
 * gives a whole value on the reading side.
 */
using System.Threading;

namespace Core.Restore
{
	public class RestoreStatistics
	{
		/// <summary>
		/// These are fields, not properties, so they can be passed by ref to Interlocked methods,
		/// which a property cannot be.
		/// </summary>
		internal long SitesRestoredCount;
		internal long LibrariesRestoredCount;
		internal long ListsRestoredCount;
		internal long LibraryItemsRestoredCount;
		internal long LibraryFoldersRestoredCount;
		internal long ListItemsRestoredCount;
		internal long ListFoldersRestoredCount;
		internal long LibraryFilesRestoredCount;
		internal long LibraryFileVersionsRestoredCount;
		internal long ListAttachmentFilesRestoredCount;
		internal long SizeRestoredInKBCount;
		internal long ErrorCount;

		/// <summary>
		/// StatusText returns StatusMessage as is; unlike the counters, it is read with no
		/// synchronization.
		/// </summary>
		internal string StatusText
		{
			get { return StatusMessage; }
		}

		internal string StatusMessage = string.Empty;

		internal long TotalSitesRestored { get { return Interlocked.Read(ref SitesRestoredCount); } }
		internal long TotalLibrariesRestored { get { return Interlocked.Read(ref LibrariesRestoredCount); } }
		internal long TotalListsRestored { get { return Interlocked.Read(ref ListsRestoredCount); } }
		internal long TotalLibraryItemsRestored { get { return Interlocked.Read(ref LibraryItemsRestoredCount); } }
		internal long TotalLibraryFoldersRestored { get { return Interlocked.Read(ref LibraryFoldersRestoredCount); } }
		internal long TotalListItemsRestored { get { return Interlocked.Read(ref ListItemsRestoredCount); } }
		internal long TotalListFoldersRestored { get { return Interlocked.Read(ref ListFoldersRestoredCount); } }
		internal long TotalLibraryFilesRestored { get { return Interlocked.Read(ref LibraryFilesRestoredCount); } }
		internal long TotalLibraryFileVersionsRestored { get { return Interlocked.Read(ref LibraryFileVersionsRestoredCount); } }
		internal long TotalListAttachmentFilesRestored { get { return Interlocked.Read(ref ListAttachmentFilesRestoredCount); } }
		internal long TotalSizeRestoredInKB { get { return Interlocked.Read(ref SizeRestoredInKBCount); } }
		internal long TotalErrors { get { return Interlocked.Read(ref ErrorCount); } }
	}
}
