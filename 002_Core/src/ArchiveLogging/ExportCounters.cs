/*
 * Holds running totals for an archive export. There is one 64-bit counter for each kind of
 * exported item: teams, channels, messages, sites, libraries, lists, their items and folders,
 * library files, file versions and list attachments. It also keeps the archived size in kilobytes
 * and an error count. The counter fields are internal, so other code in the assembly can update
 * them directly. Each Total property reads its field with Interlocked.Read. A status string and a
 * team flag sit alongside as plain fields with no interlocked access.
 */
namespace ArchiveLogging
{
    class ExportCounters
    {
        /// <summary>
        /// The counters are fields, not auto-properties, because Interlocked methods need a ref to
        /// a variable, and a property cannot be passed by ref.
        /// </summary>
        internal long teamsExportedCount;
        internal long channelsExportedCount;
        internal long messagesExportedCount;
        internal long sitesExportedCount;
        internal long librariesExportedCount;
        internal long listsExportedCount;
        internal long libraryItemsExportedCount;
        internal long libraryFoldersExportedCount;
        internal long listItemsExportedCount;
        internal long listFoldersExportedCount;
        internal long libraryFilesExportedCount;
        internal long libraryFileVersionsExportedCount;
        internal long listAttachmentFilesExportedCount;
        /// <summary>
        /// Kept in kilobytes and read back through TotalSizeArchivedInKB, so anything added here
        /// must already be in the same unit.
        /// </summary>
        internal long archivedSizeKb;
        internal long errorCount;
        /// <summary>
        /// A plain bool with no interlocked or lock protection, read and written only through
        /// IsTeam.
        /// </summary>
        bool isTeam;
        internal long TotalTeamsExported
        {
            get
            {
                // Interlocked.Read returns the whole 64-bit value atomically, even in a 32-bit
                // process where a plain long read could tear. A reader racing an update therefore
                // sees either the old total or the new one, never a mix of halves.
                return System.Threading.Interlocked.Read(ref teamsExportedCount);
            }
        }
        internal long TotalChannelsExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref channelsExportedCount);
            }
        }
        internal long TotalMessageExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref messagesExportedCount);
            }
        }

        internal long TotalSitesExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref sitesExportedCount);
            }
        }
        internal long TotalLibrariesExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref librariesExportedCount);
            }
        }
        internal long TotalListsExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref listsExportedCount);
            }
        }
        internal long TotalLibraryItemsExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref libraryItemsExportedCount);
            }
        }
        internal long TotalLibraryFoldersExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref libraryFoldersExportedCount);
            }
        }
        internal long TotalListItemsExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref listItemsExportedCount);
            }
        }
        internal long TotalListFoldersExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref listFoldersExportedCount);
            }
        }
        internal long TotalLibraryFilesExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref libraryFilesExportedCount);
            }
        }
        internal long TotalLibraryFileVersionsExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref libraryFileVersionsExportedCount);
            }
        }
        internal long TotalListAttachmentFilesExported
        {
            get
            {
                return System.Threading.Interlocked.Read(ref listAttachmentFilesExportedCount);
            }
        }
        internal long TotalSizeArchivedInKB
        {
            get
            {
                return System.Threading.Interlocked.Read(ref archivedSizeKb);
            }
        }
        internal long TotalErrors
        {
            get
            {
                return System.Threading.Interlocked.Read(ref errorCount);
            }
        }
        /// <summary>
        /// Returns statusMessage as it stands. It starts as an empty string rather than null, so
        /// callers get a usable string unless something assigns null to the field.
        /// </summary>
        internal string StatusText
        {
            get
            {
                return statusMessage;
            }
        }
        internal string statusMessage = string.Empty;

        /// <summary>
        /// Public accessor with a setter, but the class itself has no access modifier and is
        /// internal by default, so it is reachable only within the assembly.
        /// </summary>
        public bool IsTeam
        {
            get
            {
                return isTeam;
            }
            set
            {
                isTeam = value;
            }
        }
    }
}
