/*
 * Restores archived SharePoint content (a web, list, folder, file or list item) into a target site
 * through a claims context. RunRestoreAsync calls Prepare, which records the item in currentItem
 * and sets the domain-mapping flag. It then calls ExecuteRestoreItemAsync, which mounts the
 * archived web and list on the shared traversor, builds a metadata stub for the source and hands
 * it to a type-specific restorer. Those restorers receive this client and can reach its context,
 * handler, traversor and dataflow blocks. CompleteQueuesAsync then drains both blocks, so the
 * blocks serve one restore run per instance.
 */
using ContentTypeRestore;
using Core.Archive;
using Core.FileSystem;
using Core.Restore.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using Pelvera.SharePoint.Core;

namespace Core.Restore
{
    public class RestoreClient
    {
        #region private members

        /// <summary>
        /// Supplies settings, credentials or cookies, the log writer and the target-list cache that
        /// is shared across restores.
        /// </summary>
        private readonly RestoreHandler _handler;
        /// <summary>
        /// Replaced by SetCurrentContextAsync and SetClaimsContext, so CreateClientContext and
        /// GetTargetList use whichever context was set last.
        /// </summary>
        private SPClaimsContext _context;
		private bool _isDomainMappingAvailable;

		/// <summary>
		/// Both blocks hold at most ProcessorCount items; a SendAsync waits while a block is full.
		/// </summary>
		internal BufferBlock<SPWebRestore> pendingItems; 
        internal ActionBlock<SPWebRestore> processingBlock;

        /// <summary>
        /// Holds the shared CurrentWeb and ContainingList that SetCurrentArchivedContent sets for
        /// the item being restored.
        /// </summary>
        internal FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
        /// <summary>
        /// Read by GetRelativeAddressAsync instead of a parameter, so Prepare must run before any
        /// relative address is computed.
        /// </summary>
        internal RestoreItem currentItem;
        internal Dictionary<Guid, ArchiveListCache> archiveListCaches = new Dictionary<Guid, ArchiveListCache>();

        #endregion

        #region ctor

        public RestoreClient(RestoreHandler restoreHandler, SPClaimsContext context)
        {
            _handler = restoreHandler;
            _context = context;
            InitializeDataBlocks();
        }

        void InitializeDataBlocks()
        {
            pendingItems = new BufferBlock<SPWebRestore>(
                new DataflowBlockOptions
                {
                    BoundedCapacity = Environment.ProcessorCount
                }
            );

            // Runs queued web restores one at a time, because MaxDegreeOfParallelism is 1. Before
            // each item it waits out any throttling on the claims context.
            processingBlock = new ActionBlock<SPWebRestore>(
                async (item) =>
                {
                    SPClaimsContext.WaitIfThrottled();
                    await item.ExecuteAsync2();
                },
                new ExecutionDataflowBlockOptions
                {
                    BoundedCapacity = Environment.ProcessorCount,
                    MaxDegreeOfParallelism = 1
                }
            );
        }

        #endregion

        #region properties

        internal RestoreHandler Handler
        {
            get { return _handler; }
        }

        internal SPClaimsContext Context
        {
            get { return _context; }
        }

        internal bool IsDomainMappingAvailable
        {
            get { return _isDomainMappingAvailable; }
        }

        #endregion

        #region Resolve Item

        /// <summary>
        /// The queues are completed even when Prepare fails, so callers always get a drained,
        /// finished pipeline back.
        /// </summary>
        internal async Task RunRestoreAsync(RestoreItem item)
        {
            if (Prepare(item))
            {
                await ExecuteRestoreItemAsync(item);
            }

            await CompleteQueuesAsync();
        }

        /// <summary>
        /// Web and List sources are rebuilt by SiteElementCreator without a source cache. Folder,
        /// File and ListItem sources need both a target list and a non-null metadata stub; if the
        /// stub is null, the item is skipped without a log entry. Any exception is logged under an
        /// empty Guid and is not rethrown.
        /// </summary>
        internal async Task ExecuteRestoreItemAsync(RestoreItem item)
        {
            try
            {
                var sourceInfoCache = await GetSourceInfoCacheAsync(item);

                if (item.Source.Type == RestoreSourceType.Web ||
                    item.Source.Type == RestoreSourceType.List)
                {
                    await new SiteElementCreator(this, item).RestoreAsync();
                }
                else if (item.Source.Type == RestoreSourceType.Folder)
                {
                    var targetList = await GetTargetList(item);
                    if (sourceInfoCache != null)
                    {
                        var relativeUrl = await GetRelativeAddressAsync(targetList);
                        await new SPFolderRestore(this, targetList, sourceInfoCache, relativeUrl).EnumerateFolderAsync(sourceInfoCache);
                    }
                }
                else if (item.Source.Type == RestoreSourceType.File)
                {
                    var targetList = await GetTargetList(item);
                    if (sourceInfoCache != null)
                    {
                        var relativeUrl = await GetRelativeAddressAsync(targetList);
                        await new SPFileRestore(this, targetList, sourceInfoCache, relativeUrl).RestoreItemCoreAsync();
                    }
                }
                else if (item.Source.Type == RestoreSourceType.ListItem)
                {
                    var targetList = await GetTargetList(item);
                    if (sourceInfoCache != null)
                    {
                        var relativeUrl = await GetRelativeAddressAsync(targetList);
                        await new ListItemRestore(this, targetList, sourceInfoCache, relativeUrl).RestoreItemCoreAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                    Guid.Empty,
                    nameof(RestoreClient),
                    nameof(ExecuteRestoreItemAsync),
                    new[] { ex.Message }
                );
            }
        }

        /// <summary>
        /// Both overloads delegate to the current claims context, so they follow any later context
        /// switch.
        /// </summary>
        internal Microsoft.SharePoint.Client.ClientContext CreateClientContext()
        {
            return _context.CreateClientContext();
        }

        internal Microsoft.SharePoint.Client.ClientContext CreateClientContext(string skipRequestExecutorUrl)
        {
            return _context.CreateClientContext(skipRequestExecutorUrl);
        }

        /// <summary>
        /// Returns null when Target.ID is not a GUID. Otherwise it reuses the handler's cached list
        /// or mounts the current web and that list, then stores the result. If another caller added
        /// the same ID first, TryAdd keeps that entry, but this newly mounted cache is still
        /// returned.
        /// </summary>
        private async Task<SPListCache> GetTargetList(RestoreItem item)
        {
            SPListCache _returnValue = null;
            var listID = Guid.Empty;
            if (Guid.TryParse(item.Target.ID, out listID))
            {
                // Check if a List cache already existed
                if (_handler._allTargetLists.ContainsKey(listID))
                {
                    _returnValue = _handler._allTargetLists.Values.FirstOrDefault(c => object.Equals(c.ID, listID));
                }
                else
                {
                    var parentWeb = _context.Web;
                    await parentWeb.MountAsync();
                    _returnValue = new SPListCache(_context, parentWeb, listID);
                    await _returnValue.MountAsync();

                    _handler._allTargetLists.TryAdd(_returnValue.ID, _returnValue);
                }
            }

            return _returnValue;
        }

        /// <summary>
        /// Finds the folder path of the target URL below the target list. Take a site whose
        /// server-relative URL is /sites/a, whose list URL is /sites/a/Docs, and whose target URL
        /// ends in /sites/a/Docs/F1/F2. Stripping /sites/a from the site Url leaves the host, and
        /// appending the list URL gives the list's absolute address. Removing that address from the
        /// target URL leaves "F1/F2".
        /// </summary>
        internal async Task<string> GetRelativeAddressAsync(SPListCache targetList)
        {
            var _returnValue = string.Empty;
            var _targetUrl = this.currentItem.Target.Url;
            try
            {
                var _targetListUrl = await targetList.ServerRelativeUrl;
				
                // Stays empty when the list URL is missing or is the root, or when the target
                // already is the list itself.
                if(!string.IsNullOrEmpty(_targetListUrl) && _targetListUrl != "/" && !this.currentItem.Target.Url.EndsWith(_targetListUrl))
				{
                    var siteRelativeUrl = targetList.ParentWeb.Context.Site.ServerRelativeUrl;
                    var siteUrl = string.Concat(
                        (string.IsNullOrEmpty(siteRelativeUrl) ||
                        siteRelativeUrl == "/" ? 
                        targetList.ParentWeb.Context.Site.Url :
                        targetList.ParentWeb.Context.Site.Url.Replace(siteRelativeUrl, ""))
                            .TrimEnd('/'), "/", _targetListUrl.TrimStart('/')
                    );

                    // Errors inside this block, such as a null targetList, are logged and yield an
                    // empty string.
                    _returnValue = _targetUrl.Replace(siteUrl, "").TrimStart('/').TrimEnd('/');
                }
			}
			catch (Exception ex)
			{
				Diagnostics2.ErrorLogger.GetInstance().WriteError(
					Guid.Empty,
					nameof(RestoreClient),
					nameof(GetRelativeAddressAsync),
					new[] { ex.Message }
				);
			}

			return _returnValue;
		}

        internal async Task WriteItemLogAsync(RestoreLogEntry itemLog)
        {
            // Write in log
            await this.Handler.LogWriterService.ExecuteAsync(itemLog);
        }

        /// <summary>
        /// Always returns null for Web and List sources and also returns null on any error. For the
        /// other source types it mounts the archived web and list first, then builds a stub from
        /// the metadata file next to the source.
        /// </summary>
        private async Task<FileSystemInfoCache> GetSourceInfoCacheAsync(RestoreItem item)
        {
            FileSystemInfoCache _returnValue = null;
            try
            {
                if ((item.Source.Type == RestoreSourceType.Web ||
                        item.Source.Type == RestoreSourceType.List))
                    return _returnValue;

                await SetCurrentArchivedContent(item);

                var targetFilename = string.Empty;
                if (item.Source.Type == RestoreSourceType.File)
                {
                    // Create Source.Parent cache
                    targetFilename = Path.GetDirectoryName(item.Source.AbsolutePath);
                    var _targetFolder = traversor.CreateDirectoryCache(targetFilename);

                    // Create file cache
                    var _targetFilename = item.Source.AbsolutePath.Substring(0, item.Source.AbsolutePath.LastIndexOf(".v"));
                    _returnValue = await traversor.CreateFileCache(_targetFilename + ".metadata")
                        .CreateStubFileAsync(_targetFolder, false);
                }
                else if (item.Source.Type == RestoreSourceType.Folder)
                {
                    // Create Source.Parent cache
                    targetFilename = Path.GetDirectoryName(item.Source.AbsolutePath.TrimEnd('\\'));
                    var _targetFolder = traversor.CreateDirectoryCache(targetFilename);

                    // Create file cache
                    targetFilename = item.Source.AbsolutePath.TrimEnd('\\');
                    var _targetFilename = targetFilename + ".folder.metadata";
                    _returnValue = await traversor.CreateFileCache(_targetFilename).CreateStubFileAsync(_targetFolder, false);
                }
                else if (item.Source.Type == RestoreSourceType.ListItem)
                {
                    // Create Source.Parent cache
                    targetFilename = Path.GetDirectoryName(item.Source.AbsolutePath);
                    // A list item's own path is already the metadata file, so no name is derived
                    // from it.
                    var _targetFolder = this.traversor.CreateDirectoryCache(targetFilename);

                    // Create file cache
                    _returnValue = await traversor.CreateFileCache(item.Source.AbsolutePath).CreateStubFileAsync(_targetFolder, false);
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                    Guid.Empty,
                    nameof(RestoreClient),
                    nameof(GetSourceInfoCacheAsync),
                    new[] { ex.Message }
                );
            }

            return _returnValue;
        }

        /// <summary>
        /// Returns false only when reading the settings throws. An empty or null DomainMapping
        /// simply clears the flag.
        /// </summary>
        public bool Prepare(RestoreItem item)
		{
            bool _returnValue = true;
			try
			{
				this.currentItem = item;
				if (_handler.settings.DomainMapping != null && _handler.settings.DomainMapping.Count > 0)
				{
					_isDomainMappingAvailable = true;
				}
				else { _isDomainMappingAvailable = false; }
            }
			catch(Exception ex)
			{
                _returnValue = false;
				Diagnostics2.ErrorLogger.GetInstance().WriteError(
					Guid.Empty,
					nameof(RestoreClient),
					nameof(Prepare),
					new[] { ex.Message }
				);
			}

            return _returnValue;
		}

        /// <summary>
        /// Prefers cookies over credentials when both are available. If creating the context fails,
        /// the error is logged and the previous context stays in use.
        /// </summary>
        internal async Task SetCurrentContextAsync(string url)
        {
            try
            {
                if (_handler.cookies != null)
                {
                    _context = await SPClaimsContext.CreateContextAsync(url, _handler.authMode, _handler.cookies);
                }
                else
                {
                    _context = await SPClaimsContext.CreateContextAsync(url, _handler.authMode, _handler.credentials);
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                    Guid.Empty,
                    nameof(RestoreClient),
                    nameof(SetCurrentContextAsync),
                    new[] { ex.Message }
                );
            }
        }

        /// <summary>
        /// CurrentWeb is overwritten even with null. ContainingList is only replaced when a web was
        /// found, so otherwise it keeps its earlier value.
        /// </summary>
        private async Task SetCurrentArchivedContent(RestoreItem item)
        {
            try
            {
                // Set current WEB cache
                var directory = traversor.CreateDirectoryCache(item.Source.WebConfigFolderPath);
                var web = await ArchiveWebCache.CreateCache(directory);

                traversor.CurrentWeb = web;
                if (web != null)
                {
                    // Set current LIST cache
                    directory = traversor.CreateDirectoryCache(item.Source.ListConfigFolderPath);
                    traversor.ContainingList = await ArchiveListCache.CreateCache(directory, web);
                }
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                    Guid.Empty,
                    nameof(RestoreClient),
                    "MountArchiveSiteAndListAsync",
                    new[] { ex.Message }
                );
            }
        }

        /// <summary>
        /// Completes the data blocks and waits until they have finished.
        /// </summary>
        internal async Task CompleteQueuesAsync()
        {
            // After Complete, neither block accepts new items. Awaiting both completions waits for
            // queued restores to finish, and the task reports a fault if either block failed.
            this.processingBlock.Complete();
            this.pendingItems.Complete();
            await Task.WhenAll(processingBlock.Completion, pendingItems.Completion).ConfigureAwait(false);
        }

        /// <summary>
        /// Swaps the context without re-authenticating; later client contexts and target-list
        /// lookups use it.
        /// </summary>
        internal void SetClaimsContext(SPClaimsContext context)
        {
            _context = context;
        }
        #endregion
    }
}
