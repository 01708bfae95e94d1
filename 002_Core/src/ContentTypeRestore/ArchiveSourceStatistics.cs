/*
 * Walks archived content on disk and adds up counts and byte sizes for a restore request. Requests
 * enter either through CalculateAsync or through RequestBuffer, which feeds RequestProcessor. Both
 * paths reach CalculateStatisticsAsync, which branches on the source type and descends into webs,
 * lists, folders or single files. Every counter is a long that is changed with Interlocked and
 * read back with Interlocked.Read, so concurrent calls don't lose increments. Each level catches
 * and logs its own exceptions, so a failure in one list or file keeps the totals gathered so far
 * and lets the other items continue.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using Core.Archive;
using Core.FileSystem;
using Core.Restore;
using Core.Restore.Models;
using Pelvera.SharePoint.Core;

namespace ContentTypeRestore
{
	internal class ArchiveSourceStatistics
	{
		/// <summary>
		/// Holds at most ProcessorCount requests. When it is full, SendAsync waits and Post returns
		/// false, so a caller feeding many requests is held back.
		/// </summary>
		internal BufferBlock<RestoreStatisticsRequest> RequestBuffer;
		/// <summary>
		/// Each item counts as done only when the task returned by CalculateStatisticsAsync
		/// finishes. Completing RequestBuffer carries completion here through the link, so awaiting
		/// this block's Completion waits for every queued request.
		/// </summary>
		internal ActionBlock<RestoreStatisticsRequest> RequestProcessor;
		/// <summary>
		/// Counts only the sub-webs found below the starting web. The root web of a Web request is
		/// never added.
		/// </summary>
		private long totalSites;
		private long totalFiles;
		/// <summary>
		/// Takes each library's ItemCount, plus one for every Folder, File or ListItem request.
		/// </summary>
		private long totalLibraryItemsCount;
		private long totalListItemsCount;
		private long totalLibraries;
		private long totalLists;
		/// <summary>
		/// Adds library file lengths, the length of each stored version of those files, and list
		/// item attachment lengths.
		/// </summary>
		private long totalSize;
		private long totalListItemAttachmentFiles;
		private long totalLibraryFiles;
		private long totalLibraryFolders;
		private long totalListFolders;
		private long totalLibraryFileVersions;
		private RestoreHandler restoreHandler;
		private BufferBlock<ArchiveListCache> listBuffer;
		private ActionBlock<ArchiveListCache> listProcessor;

		internal long TotalSites
		{
			get
			{
				return Interlocked.Read(ref totalSites);
			}
		}

		internal long TotalFiles
		{
			get
			{
				return Interlocked.Read(ref totalFiles);
			}
		}

		internal long TotalLibraryItemsCount
		{
			get
			{
				return Interlocked.Read(ref totalLibraryItemsCount);
			}
		}

		internal long TotalListItemsCount
		{
			get
			{
				return Interlocked.Read(ref totalListItemsCount);
			}
		}

		internal long TotalLibraries
		{
			get
			{
				return Interlocked.Read(ref totalLibraries);
			}
		}

		internal long TotalLists
		{
			get
			{
				return Interlocked.Read(ref totalLists);
			}
		}

		internal long TotalSize
		{
			get
			{
				return Interlocked.Read(ref totalSize);
			}
		}

		internal long TotalListItemAttachmentFiles
		{
			get
			{
				return Interlocked.Read(ref totalListItemAttachmentFiles);
			}
		}

		internal long TotalLibraryFiles
		{
			get
			{
				return Interlocked.Read(ref totalLibraryFiles);
			}
		}

		internal long TotalLibraryFolders
		{
			get
			{
				return Interlocked.Read(ref totalLibraryFolders);
			}
		}

		internal long TotalListFolders
		{
			get
			{
				return Interlocked.Read(ref totalListFolders);
			}
		}

		internal long TotalLibraryFileVersions
		{
			get
			{
				return Interlocked.Read(ref totalLibraryFileVersions);
			}
		}

		internal ArchiveSourceStatistics(RestoreHandler restoreHandler)
		{
			this.restoreHandler = restoreHandler;
			// The blocks are built in the constructor so RequestBuffer accepts posts as soon as
			// the object exists.
			InitializeBlocks();
		}

		private void InitializeBlocks()
		{
			RequestBuffer = new BufferBlock<RestoreStatisticsRequest>(new DataflowBlockOptions
			{
				BoundedCapacity = Environment.ProcessorCount
			});
			RequestProcessor = new ActionBlock<RestoreStatisticsRequest>((RestoreStatisticsRequest info) => CalculateStatisticsAsync(info), new ExecutionDataflowBlockOptions
			{
				BoundedCapacity = Environment.ProcessorCount
			});
			RequestBuffer.LinkTo(target: RequestProcessor, linkOptions: new DataflowLinkOptions
			{
				PropagateCompletion = true
			});
			listBuffer = new BufferBlock<ArchiveListCache>(new DataflowBlockOptions
			{
				BoundedCapacity = Environment.ProcessorCount
			});
			listProcessor = new ActionBlock<ArchiveListCache>(async delegate(ArchiveListCache message)
			{
				await CalculateListTotalSizeAsync(message);
			}, new ExecutionDataflowBlockOptions
			{
				BoundedCapacity = Environment.ProcessorCount
			});
			listBuffer.LinkTo(target: listProcessor, linkOptions: new DataflowLinkOptions
			{
				PropagateCompletion = true
			});
		}

		/// <summary>
		/// Skips the dataflow blocks and their capacity limit and runs the same work inline for a
		/// single request.
		/// </summary>
		internal async Task CalculateAsync(RestoreStatisticsRequest request)
		{
			await CalculateStatisticsAsync(request);
		}

		private async Task CalculateStatisticsAsync(RestoreStatisticsRequest request)
		{
			try
			{
				FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(traversalType: FileSystemFolderTraversalType.RegularFolderTraversal);
				// The web cache is built for every source type because each list cache is created
				// with its parent web.
				ArchiveWebCache webCache = await ArchiveWebCache.CreateCache(webConfigFolder: traversor.CreateDirectoryCache(path: request.Item.Source.WebConfigFolderPath));
				if (request.Item.Source.Type == RestoreSourceType.Web)
				{
					await CalculateWebStatisticsAsync(webCache);
				}
				else if (request.Item.Source.Type == RestoreSourceType.List)
				{
					ArchiveListCache listCache = await ArchiveListCache.CreateCache(listConfigFolder: traversor.CreateDirectoryCache(path: request.Item.Source.ListConfigFolderPath), parentWeb: webCache);
					await CalculateListStatisticsAsync(listCache);
				}
				else if (request.Item.Source.Type == RestoreSourceType.Folder)
				{
					// The folder itself counts as one library folder and one library item,
					// whatever the list's base type, before its contents are traversed.
					FileSystemInfoCache sourceInfo = traversor.CreateDirectoryCache(path: request.Item.Source.AbsolutePath);
					ArchiveListCache listCache = await ArchiveListCache.CreateCache(listConfigFolder: traversor.CreateDirectoryCache(path: request.Item.Source.ListConfigFolderPath), parentWeb: webCache);
					Interlocked.Increment(ref totalLibraryFolders);
					Interlocked.Increment(ref totalLibraryItemsCount);
					await CalculateFolderStatisticsAsync(sourceInfo, listCache);
					sourceInfo = null;
				}
				else if (request.Item.Source.Type == RestoreSourceType.File || request.Item.Source.Type == RestoreSourceType.ListItem)
				{
					// Counted as a library file and item even when the list isn't a document
					// library. Only the sizing below depends on the base type.
					Interlocked.Increment(ref totalLibraryFiles);
					Interlocked.Increment(ref totalLibraryItemsCount);
					// Drops everything from the last ".v" onward. For example,
					// "Docs\report.docx.v3" becomes "Docs\report.docx", and then
					// "report.docx.metadata" is opened. If there is no ".v", LastIndexOf gives -1
					// and Substring throws. The catch below logs it, and the two increments above
					// stay counted.
					string sourceFilePathWithoutVersion = request.Item.Source.AbsolutePath.Substring(0, request.Item.Source.AbsolutePath.LastIndexOf(value: ".v"));
					FileSystemInfoCache sourceInfo = traversor.CreateFileCache(path: sourceFilePathWithoutVersion + ".metadata");
					ArchiveListCache listCache = await ArchiveListCache.CreateCache(listConfigFolder: traversor.CreateDirectoryCache(path: request.Item.Source.ListConfigFolderPath), parentWeb: webCache);
					if (listCache.BaseType == SPBaseType.DocumentLibrary)
					{
						await CalculateLibraryFileVersionsSizeAsync(sourceInfo);
					}
					else
					{
						await CalculateListItemFileVersionsSizeAsync(sourceInfo);
					}
					sourceInfo = null;
				}
				traversor = null;
			}
			catch (Exception ex)
			{
				// Only the message is logged and nothing is rethrown, so RequestProcessor keeps
				// taking requests instead of faulting.
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateStatisticsAsync", ex.Message);
			}
		}

		/// <summary>
		/// Works depth-first: a web's visible lists come first, then its sub-web count is added,
		/// then each sub-web is handled the same way. For example, a root with 2 sub-webs, each
		/// holding 1 sub-web, gives totalSites 2 + 1 + 1 = 4. A null web adds nothing.
		/// </summary>
		private async Task CalculateWebStatisticsAsync(ArchiveWebCache webCache)
		{
			try
			{
				if (webCache != null)
				{
					await EnumerateListsAsync(webCache);
					List<ArchiveWebCache> subWebs = await webCache.SubWebs;
					int webCount = subWebs.Count();
					Interlocked.Add(ref totalSites, webCount);
					foreach (ArchiveWebCache subWeb in subWebs)
					{
						await CalculateWebStatisticsAsync(subWeb);
					}
				}
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateWebStatisticsAsync", ex.Message);
			}
		}

		private async Task CalculateListStatisticsAsync(ArchiveListCache listCache)
		{
			try
			{
				await FindBaseTypeAndCalculateListSizeAsync(listCache);
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateListStatisticsAsync", ex.Message);
			}
		}

		/// <summary>
		/// Recursively visits every file and folder of the list. In libraries, each file adds its
		/// length and versions to totalSize. In other lists, only the attachments of each file
		/// entry are sized. Folders go to separate library and list folder counters.
		/// </summary>
		private async Task CalculateListTotalSizeAsync(ArchiveListCache list)
		{
			try
			{
				await FileSystemTraversorFactory.CreateTraversor(traversalType: FileSystemFolderTraversalType.ArchiveFolderTraversal).TraverseAsync(element: list, traversalOption: FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive, traversor: async (FileSystemInfoCache source, string path, NameLiteral name) =>
				{
					if (list.BaseType == SPBaseType.DocumentLibrary)
					{
						if (source.IsDirectory)
						{
							Interlocked.Increment(ref totalLibraryFolders);
						}
						else
						{
							Interlocked.Increment(ref totalLibraryFiles);
							await CalculateLibraryFileVersionsSizeAsync(source);
						}
					}
					else if (source.IsDirectory)
					{
						Interlocked.Increment(ref totalListFolders);
					}
					else
					{
						await CalculateListItemFileVersionsSizeAsync(source);
					}
					return FileSystemTraversalCallbackResult.Continue;
				}, searchPattern: "*.*");
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateListTotalSizeAsync", ex.Message);
			}
		}

		/// <summary>
		/// Only attachment lengths are added; the list item's own entry adds no bytes. Each
		/// attachment path is opened as a file cache to read its length.
		/// </summary>
		private async Task CalculateListItemFileVersionsSizeAsync(FileSystemInfoCache source)
		{
			try
			{
				List<string> attachments = await source.Attachments;
				FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(traversalType: FileSystemFolderTraversalType.RegularFolderTraversal);
				// The attachment count is added before any length is read. If a later attachment
				// fails, the count stays while some sizes are missing.
				Interlocked.Add(ref totalListItemAttachmentFiles, attachments.Count);
				foreach (string attachment in attachments)
				{
					FileSystemInfoCache attachmentInfo = traversor.CreateFileCache(path: attachment);
					long length = attachmentInfo.Length;
					Interlocked.Add(ref totalSize, length);
				}
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateListitemFileVersionsSize", ex.Message);
			}
		}

		/// <summary>
		/// Adds the current file length plus each version's length. For example, a 100-byte file
		/// with versions of 80 and 60 bytes adds 240 to totalSize and 2 to
		/// totalLibraryFileVersions.
		/// </summary>
		private async Task CalculateLibraryFileVersionsSizeAsync(FileSystemInfoCache source)
		{
			try
			{
				long length = source.Length;
				Interlocked.Add(ref totalSize, length);
				IList<FileSystemInfoVersion> fileVersions = source.FileVersions;
				if (fileVersions.Count() > 0)
				{
					foreach (FileSystemInfoVersion fileVersion in fileVersions)
					{
						long versionLength = fileVersion.File.Length;
						Interlocked.Add(ref totalSize, versionLength);
					}
				}
				int versionCount = fileVersions.Count;
				Interlocked.Add(ref totalLibraryFileVersions, versionCount);
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateLibraryFileVersionsSize", ex.Message);
			}
		}

		/// <summary>
		/// Uses the same classification as CalculateListTotalSizeAsync, but starts at a folder path
		/// instead of the list root. The list is used only to pick the base type.
		/// </summary>
		private async Task CalculateFolderStatisticsAsync(FileSystemInfoCache sourceInfo, ArchiveListCache listCache)
		{
			try
			{
				await FileSystemTraversorFactory.CreateTraversor(traversalType: FileSystemFolderTraversalType.ArchiveFolderTraversal).TraverseAsync(path: sourceInfo.FullName, traversalOption: FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive, traversor: async (FileSystemInfoCache source, string path, NameLiteral name) =>
				{
					if (listCache.BaseType == SPBaseType.DocumentLibrary)
					{
						if (source.IsDirectory)
						{
							Interlocked.Increment(ref totalLibraryFolders);
						}
						else
						{
							Interlocked.Increment(ref totalLibraryFiles);
							await CalculateLibraryFileVersionsSizeAsync(source);
						}
					}
					else if (source.IsDirectory)
					{
						Interlocked.Increment(ref totalListFolders);
					}
					else
					{
						await CalculateListItemFileVersionsSizeAsync(source);
					}
					return FileSystemTraversalCallbackResult.Continue;
				}, searchPattern: "*.*");
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "CalculateFolderStatisticsAsync", ex.Message);
			}
		}

		/// <summary>
		/// Hidden lists are skipped entirely, so the totals cover visible lists only. A failing
		/// list is caught inside FindBaseTypeAndCalculateListSizeAsync, so the loop continues. A
		/// failure loading AllLists stops the lists of that web only.
		/// </summary>
		private async Task EnumerateListsAsync(ArchiveWebCache webCache)
		{
			try
			{
				foreach (ArchiveListCache list in await webCache.AllLists)
				{
					if (!list.Hidden)
					{
						await FindBaseTypeAndCalculateListSizeAsync(list);
					}
				}
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "EnumerateListsAsync", ex.Message);
			}
		}

		/// <summary>
		/// ItemCount goes into both the per-kind count and totalFiles. For example, a library with
		/// 5 items and a list with 3 give totalLibraryItemsCount 5, totalListItemsCount 3 and
		/// totalFiles 8.
		/// </summary>
		private async Task FindBaseTypeAndCalculateListSizeAsync(ArchiveListCache list)
		{
			try
			{
				if (list.BaseType == SPBaseType.DocumentLibrary)
				{
					Interlocked.Increment(ref totalLibraries);
					int libraryItemCount = list.ItemCount;
					Interlocked.Add(ref totalLibraryItemsCount, libraryItemCount);
				}
				else
				{
					Interlocked.Increment(ref totalLists);
					int listItemCount = list.ItemCount;
					Interlocked.Add(ref totalListItemsCount, listItemCount);
				}
				Interlocked.Add(ref totalFiles, list.ItemCount);
				// A list reporting no items is not walked on disk, so its folders and sizes stay
				// uncounted.
				if (list.ItemCount > 0)
				{
					await CalculateListTotalSizeAsync(list);
				}
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "ArchiveSourceStatistics", "FindBaseTypeAndCalculateListSize", ex.Message);
			}
		}
	}
}
