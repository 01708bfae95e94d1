/*
 * Defines the XML document that records a restore job's summary: timing strings, an error count,
 * warnings text, and two nested blocks of totals. One block describes the archive side and the
 * other what has been restored. SaveAsync writes it as RestoreJobStatistics.xml in the current
 * restore timestamp folder, and LoadProjectAsync reads that file name back from a given folder;
 * both go through XmlSerializationManager. Element names come from nameof, so renaming a member
 * renames its XML element, and files written before will no longer fill it.
 */
using Core.Archive;
using Core.Utilities;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Restore
{
    /// <summary>
    /// The XML namespace is part of how the serializer matches elements, so changing it stops
    /// earlier files from loading into this type.
    /// </summary>
    [XmlType(TypeName = "RestoreJobStatistics",Namespace = "http://schemas.archiver.example/restorejobstatistics/")]
    [Serializable]
    public class RestoreJobStatistics
    {
		public const string FILE_NAME = "RestoreJobStatistics.xml";

		/// <summary>
		/// Times are kept as preformatted strings and start empty, so their format is whatever the
		/// code setting them chose.
		/// </summary>
		[XmlElement(ElementName = nameof(StartTime))]
		public string StartTime = string.Empty;

		[XmlElement(ElementName = nameof(EndTime))]
		public string EndTime = string.Empty;

		[XmlElement(ElementName = nameof(ElapsedTime))]
		public string ElapsedTime = string.Empty;

		[XmlElement(ElementName = nameof(Errors))]
		public long Errors { get; set; }

		/// <summary>
		/// Warnings is text rather than a count and starts null, so the serializer leaves its
		/// element out until it is set.
		/// </summary>
		[XmlElement(ElementName = nameof(Warnings))]
		public string Warnings { get; set; }

		/// <summary>
		/// Both nested blocks are created with the object, so totals can be set without a null
		/// check, and a loaded file that lacks the element keeps the empty instance.
		/// </summary>
		[XmlElement(ElementName = nameof(ArchiveStatistics))]
		public Core.Restore.ArchiveXmlStatistics ArchiveStatistics { get; set; } = new ArchiveXmlStatistics();

		[XmlElement(ElementName = nameof(RestoreStatistics))]
		public RestoreXmlStatistics RestoreStatistics { get; set; } = new RestoreXmlStatistics();

		/// <summary>
		/// Always targets the current restore timestamp folder, whereas LoadProjectAsync takes its
		/// folder explicitly. A job loaded from an earlier folder would be saved into the current
		/// one.
		/// </summary>
		public Task SaveAsync()
		{
			var filePath = Path.Combine(Product.RestoreTimestampFolder, FILE_NAME);
			return XmlSerializationManager<RestoreJobStatistics>.SerializeAsync(this, filePath);
		}

		/// <summary>
		/// Expects folderPath to hold RestoreJobStatistics.xml; what happens on a missing or
		/// malformed file is left to XmlSerializationManager.
		/// </summary>
		public static Task<RestoreJobStatistics> LoadProjectAsync(string folderPath)
		{
			return XmlSerializationManager<RestoreJobStatistics>.DeserializeAsync(Path.Combine(folderPath, FILE_NAME));
		}
	}

	/// <summary>
	/// Totals of what the restore has done; it has eleven counters to the archive block's twelve,
	/// with no counterpart to TotalFiles.
	/// </summary>
	public class RestoreXmlStatistics
	{
		[XmlElement(ElementName = nameof(CurrentState))]
		public State CurrentState { get; set; }

		[XmlElement(ElementName = nameof(TotalSitesRestored))]
		public long TotalSitesRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryItemsRestored))]
		public long TotalLibraryItemsRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalListItemsRestored))]
		public long TotalListItemsRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalLibrariesRestored))]
		public long TotalLibrariesRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalListsRestored))]
		public long TotalListsRestored { get; set; }

		/// <summary>
		/// The unit is stated as KB here, while the archive block's TotalSize names no unit, so
		/// check units before comparing the two.
		/// </summary>
		[XmlElement(ElementName = nameof(TotalSizeRestoredInKB))]
		public long TotalSizeRestoredInKB { get; set; }

		[XmlElement(ElementName = nameof(TotalListAttachmentFilesRestored))]
		public long TotalListAttachmentFilesRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFilesRestored))]
		public long TotalLibraryFilesRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFoldersRestored))]
		public long TotalLibraryFoldersRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalListFoldersRestored))]
		public long TotalListFoldersRestored { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFileVersionsRestored))]
		public long TotalLibraryFileVersionsRestored { get; set; }
	}

	/// <summary>
	/// Totals for the archive side, with its own CurrentState kept apart from the restore block's.
	/// </summary>
	public class ArchiveXmlStatistics
	{
		[XmlElement(ElementName = nameof(CurrentState))]
		public State CurrentState { get; set; }

		[XmlElement(ElementName = nameof(TotalSites))]
		public long TotalSites { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryItemsCount))]
		public long TotalLibraryItemsCount { get; set; }

		[XmlElement(ElementName = nameof(TotalListItemsCount))]
		public long TotalListItemsCount { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraries))]
		public long TotalLibraries { get; set; }

		[XmlElement(ElementName = nameof(TotalLists))]
		public long TotalLists { get; set; }

		[XmlElement(ElementName = nameof(TotalSize))]
		public long TotalSize { get; set; }

		[XmlElement(ElementName = nameof(TotalListItemAttachmentFiles))]
		public long TotalListItemAttachmentFiles { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFiles))]
		public long TotalLibraryFiles { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFolders))]
		public long TotalLibraryFolders { get; set; }

		[XmlElement(ElementName = nameof(TotalListFolders))]
		public long TotalListFolders { get; set; }

		[XmlElement(ElementName = nameof(TotalLibraryFileVersions))]
		public long TotalLibraryFileVersions { get; set; }

		[XmlElement(ElementName = nameof(TotalFiles))]
		public long TotalFiles { get; set; }
	}
}
