/*
 * Holds the statistics for one archive job as an XML-serializable record: timing strings, counts
 * taken from the SharePoint source, counts of what was exported, and error and warning fields.
 * SaveAsync writes the whole object graph through the generic XmlSerializationManager to a fixed
 * file name under Product.ArchiveTimestampLogsFolder. LoadProjectAsync reads that same file name
 * back from a folder the caller passes in. Both nested statistics objects are created when the
 * record is constructed.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

using Core.Utilities;

namespace Core.Archive
{
    /// <summary>
    /// The attribute fixes the serialized type name and namespace, so the XML stays loadable by
    /// LoadProjectAsync only while these values match what was written.
    /// </summary>
    [Serializable, XmlType("ArchivejobStatistics", Namespace = "http://schemas.pelvera.com/archiver/archivejobstatistics/")]
    public class ArchiveJobStatistics
    {
        /// <summary>
        /// SaveAsync and LoadProjectAsync both build the path from this name, so a saved file can
        /// only be found again while the two use it unchanged.
        /// </summary>
        public const string FILE_NAME = "ArchiveJobStatistics.xml";
        [XmlElement]
        public string StartTime = string.Empty;

        [XmlElement]
        public string EndTime = string.Empty;

        [XmlElement]
        public string ElapsedTime = string.Empty;

        [XmlElement]
        public SharePointXmlStatistics SPSourceStatistics { get; set; } = new SharePointXmlStatistics();

        [XmlElement]
        public ArchiveXmlStatistics ArchiveStatistics { get; set; } = new ArchiveXmlStatistics();

        [XmlElement]
        public long Errors { get; set; }

        /// <summary>
        /// Errors is a count, but Warnings is a string with no default. It stays null until set,
        /// and XmlSerializer then leaves the element out.
        /// </summary>
        [XmlElement]
        public string Warnings { get; set; }
   
        /// <summary>
        /// The folder comes from the static Product.ArchiveTimestampLogsFolder, so that value must
        /// be set before saving. Await the returned task to see completion or serialization errors.
        /// </summary>
        public Task SaveAsync()
        {
            string saveName = Path.Combine(Product.ArchiveTimestampLogsFolder, ArchiveJobStatistics.FILE_NAME);

            return XmlSerializationManager<ArchiveJobStatistics>.SerializeAsync(this, saveName);
        }

        /// <summary>
        /// Reads from any folder the caller names, not only the logs folder SaveAsync writes to, so
        /// the caller chooses which job's file is loaded.
        /// </summary>
        public static Task<ArchiveJobStatistics> LoadProjectAsync(string folderPath)
        {
            return XmlSerializationManager<ArchiveJobStatistics>
                .DeserializeAsync(Path.Combine(folderPath, ArchiveJobStatistics.FILE_NAME));
        }
    }

    /// <summary>
    /// Counts of exported items. Most fields mirror one in SharePointXmlStatistics, for example
    /// TotalLists and TotalListsExported, so source and archived totals can be compared.
    /// </summary>
    public class ArchiveXmlStatistics
    {
        [XmlElement]
        public State CurrentState { get; set; }

        [XmlElement]
        public long TotalSitesExported { get; set; }

        [XmlElement]
        public long TotalLibraryItemsExported { get; set; }

        [XmlElement]
        public long TotalListItemsExported { get; set; }

        [XmlElement]
        public long TotalLibrariesExported { get; set; }

        [XmlElement]
        public long TotalListsExported { get; set; }

        [XmlElement]
        public long TotalSizeArchivedInKB { get; set; }

        [XmlElement]
        public long TotalListAttachmentFilesExported { get; set; }

        [XmlElement]
        public long TotalLibraryFilesExported { get; set; }

        [XmlElement]
        public long TotalLibraryFoldersExported { get; set; }

        [XmlElement]
        public long TotalListFoldersExported { get; set; }

        [XmlElement]
        public long TotalLibraryFileVersionsExported { get; set; }

        [XmlElement]
        public long TotalTeamsExported { get; set; }

        [XmlElement]
        public long TotalChannelsExported { get; set; }

        [XmlElement]
        public long TotalMessagesExported { get; set; }
    }

    public class SharePointXmlStatistics
    {
        [XmlElement]
        public State CurrentState { get; set; }

        [XmlElement]
        public long TotalSites { get; set; }

        [XmlElement]
        public long TotalLibraryItemsCount { get; set; }

        [XmlElement]
        public long TotalListItemsCount { get; set; }

        [XmlElement]
        public long TotalLibraries { get; set; }

        [XmlElement]
        public long TotalLists { get; set; }

        [XmlElement]
        public long TotalSize { get; set; }

        [XmlElement]
        public long TotalListItemAttachmentFiles { get; set; }

        [XmlElement]
        public long TotalLibraryFiles { get; set; }

        [XmlElement]
        public long TotalLibraryFolders { get; set; }

        [XmlElement]
        public long TotalListFolders { get; set; }

        [XmlElement]
        public long TotalLibraryFileVersions { get; set; }

        /// <summary>
        /// This field has no counterpart among the exported counts in ArchiveXmlStatistics.
        /// </summary>
        [XmlElement]
        public long TotalFiles { get; set; }

        [XmlElement]
        public long TotalTeams { get; set; }

        [XmlElement]
        public long TotalChannels { get; set; }

        [XmlElement]
        public long TotalMessages { get; set; }
    }
}
