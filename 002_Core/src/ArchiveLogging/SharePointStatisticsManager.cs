/*
 * Walks SharePoint webs, lists and items and Teams channels to tally counts and byte sizes for an
 * archive job, using a chain of bounded TPL Dataflow blocks. A StatisticsRequest posted through
 * PostRequestAsync is routed by SharePointObjectType to web traversal, a single list, a team or a
 * single channel. Web traversal and list requests queue ListMessage entries, list scanning queues
 * an ItemMessage for each file or non-folder item, and Teams messages queue their attachment
 * lists. Every stage adds to shared long counters with Interlocked, and the Total properties read
 * them with Interlocked.Read, so callers can sample progress while workers run. Each stage first
 * checks the handler's CanProceed and HaveLicensedUnits and does no further work once either is
 * false. List scanning also writes a per-list .config scan log under
 * Product.ArchiveTimestampFolder, in folders named after site, web and list IDs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using System.Xml.XPath;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using Core.Settings;
using Core.Utilities;
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Teams;

namespace ArchiveLogging
{
    /// <summary>
    /// Each instance owns its own pipeline and counters, so its totals cover only the requests
    /// posted to that instance.
    /// </summary>
    internal class SharePointStatisticsManager
    {
        /// <summary>
        /// Refers to the same ArchiveHandler object as archiveHandler, seen through IJob; it is
        /// read only for the stop check inside the version loop of CalculateLibraryFileSizeAsync.
        /// </summary>
        private IJob job;

        private ArchiveHandler archiveHandler;

        /// <summary>
        /// Creates the timestamp folder and the per-web folders that hold the per-list scan logs.
        /// </summary>
        private readonly FileSystemHandler fileSystem;

        /// <summary>
        /// Entry queue for requests, bounded to Environment.ProcessorCount entries, so
        /// PostRequestAsync stays pending while it is full.
        /// </summary>
        internal BufferBlock<StatisticsRequest> RequestBuffer;

        /// <summary>
        /// Handles one request at a time, because no MaxDegreeOfParallelism is set and Dataflow
        /// defaults to 1; a web request holds this block until its whole subtree of webs and lists
        /// has been queued.
        /// </summary>
        internal ActionBlock<StatisticsRequest> RequestProcessor;

        /// <summary>
        /// Queues one message for each library file or non-folder list item, fed by ScanItemAsync
        /// in CalculateListTotalSizeAsync.
        /// </summary>
        private BufferBlock<ItemMessage> itemBuffer;

        private ActionBlock<ItemMessage> itemProcessor;

        /// <summary>
        /// Queues one message for each list to scan, fed by EnumerateListAsync and
        /// CalculateListStatisticsAsync.
        /// </summary>
        private BufferBlock<ListMessage> listBuffer;

        private ActionBlock<ListMessage> listProcessor;

        /// <summary>
        /// Queues the attachment list of each Teams message or reply that has at least one
        /// attachment.
        /// </summary>
        private BufferBlock<List<AttachmentCache>> attachmentBuffer;

        private ActionBlock<List<AttachmentCache>> attachmentProcessor;

        /// <summary>
        /// Counts subwebs found during traversal; the web named by the request itself is never
        /// added.
        /// </summary>
        private long totalSites;

        /// <summary>
        /// Sum of ItemCount over every counted list and library, so folders are included.
        /// </summary>
        private long totalFiles;

        private long totalLibraryItems;

        private long totalListItems;

        private long totalLibraries;

        private long totalLists;

        /// <summary>
        /// Running byte total fed by library file sizes, their version sizes, list item attachment
        /// sizes and Teams attachment sizes; it is internal and can be read directly, but TotalSize
        /// gives an atomic read.
        /// </summary>
        internal long SizeBytes;

        /// <summary>
        /// Counts list item attachments and also Teams attachments that have a ContentUrl.
        /// </summary>
        private long totalAttachmentFiles;

        /// <summary>
        /// Counts library items whose FSObjType is not "1", that is, files; non-folder list items
        /// have no matching counter.
        /// </summary>
        private long totalLibraryFiles;

        private long totalLibraryFolders;

        private long totalListFolders;

        private long totalTeams;

        private long totalChannels;

        private long totalMessages;

        /// <summary>
        /// Number of versions over library files whose version loop ran to the end.
        /// </summary>
        private long totalLibraryFileVersions;

        /// <summary>
        /// Keeps the handler under two fields and builds the pipeline before returning, so
        /// PostRequestAsync can be called at once.
        /// </summary>
        internal SharePointStatisticsManager(ArchiveHandler c)
        {
            job = c;
            archiveHandler = c;
            fileSystem = FileSystemHandler.CreateHandler();
            InitializePipeline();
        }

        /// <summary>
        /// Builds four buffer-then-action pairs: requests, lists, items and Teams attachments.
        /// Every buffer is bounded to Environment.ProcessorCount, so a producer awaiting SendAsync
        /// pauses while the next stage is full. Each link propagates completion, so completing a
        /// buffer completes its processor once the queued messages are handled. The three inner
        /// processors take their capacity from MaxConcurrentFileUploadCount, which must convert to
        /// a 16-bit integer.
        /// </summary>
        private void InitializePipeline()
        {
            RequestBuffer = new BufferBlock<StatisticsRequest>(new DataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            RequestProcessor = new ActionBlock<StatisticsRequest>(delegate (StatisticsRequest info)
            {
                // Routes by type string: "List" goes to CalculateListStatisticsAsync, "Team" to
                // CalculateTeamStatisticsAsync, "Channel" to CalculateChannelStatisticsAsync, and
                // any other value, such as "Site", falls through to CalculateWebStatisticsAsync.
                return (!(info.SharePointObjectType == "List")) ? ((!(info.SharePointObjectType == "Team")) ? ((!(info.SharePointObjectType == "Channel")) ? CalculateWebStatisticsAsync(info) : CalculateChannelStatisticsAsync(info)) : CalculateTeamStatisticsAsync(info)) : CalculateListStatisticsAsync(info);
            }, new ExecutionDataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            RequestBuffer.LinkTo(RequestProcessor, new DataflowLinkOptions
            {
                PropagateCompletion = true
            });
            listBuffer = new BufferBlock<ListMessage>(new DataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            // Lists are scanned in parallel up to ThresholdSettings.MaxDegreeOfParallelism, and
            // each worker calls SPClaimsContext.WaitIfThrottled before it starts a list.
            listProcessor = new ActionBlock<ListMessage>(async delegate (ListMessage message)
            {
                SPClaimsContext.WaitIfThrottled();
                await CalculateListTotalSizeAsync(message);
            }, new ExecutionDataflowBlockOptions
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = ThresholdSettings.MaxDegreeOfParallelism
            });
            listBuffer.LinkTo(listProcessor, new DataflowLinkOptions
            {
                PropagateCompletion = true
            });
            itemBuffer = new BufferBlock<ItemMessage>(new DataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            // Items are sized in parallel with the same limits as lists, again calling
            // WaitIfThrottled before each item.
            itemProcessor = new ActionBlock<ItemMessage>(async delegate (ItemMessage message)
            {
                SPClaimsContext.WaitIfThrottled();
                await CalculateItemSizeAsync(message);
            }, new ExecutionDataflowBlockOptions
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = ThresholdSettings.MaxDegreeOfParallelism
            });
            itemBuffer.LinkTo(itemProcessor, new DataflowLinkOptions
            {
                PropagateCompletion = true
            });
            attachmentBuffer = new BufferBlock<List<AttachmentCache>>(new DataflowBlockOptions
            {
                BoundedCapacity = Environment.ProcessorCount
            });
            // Attachment lists are sized in parallel; unlike the list and item stages this worker
            // does not call WaitIfThrottled first.
            attachmentProcessor = new ActionBlock<List<AttachmentCache>>(delegate (List<AttachmentCache> item)
            {
                return CalculateTeamAttachmentsSizeAsync(item);
            }, new ExecutionDataflowBlockOptions
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = ThresholdSettings.MaxDegreeOfParallelism
            });
            attachmentBuffer.LinkTo(attachmentProcessor, new DataflowLinkOptions
            {
                PropagateCompletion = true
            });
        }

        /// <summary>
        /// Handles a Channel request: loads the team by c.ID and one channel by c.ChannelID,
        /// counting one team and one channel, then walks the channel's top-level messages with
        /// ProcessMessageWithRepliesAsync, which also walks replies. Example: a channel with 2
        /// messages holding 3 replies each adds 1 team, 1 channel and 8 messages. Exceptions are
        /// logged and not rethrown, so the request processor keeps running; a team counted before a
        /// failure stays counted.
        /// </summary>
        private async Task CalculateChannelStatisticsAsync(StatisticsRequest c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    TeamCache tc = await c.TeamContext.GetTeamByIdAsync(c.ID);
                    Interlocked.Increment(ref totalTeams);
                    ChannelCache colCache = await tc.GetChannelByIdAsync(c.ChannelID);
                    Interlocked.Increment(ref totalChannels);
                    await colCache.GetChannelMessagesAsync(new Func<ConversationCache, Task<bool>>(ProcessMessageWithRepliesAsync));
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateChannelStatisticsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Walks the replies of one message; each reply adds one message and queues its
        /// attachments. The callback returns false instead of counting once the job stops or runs
        /// out of licensed units. Failures are logged under ChannelArchive and do not reach the
        /// caller, so the top-level walk goes on to the next message.
        /// </summary>
        private async Task CheckIfMessageRepliesAvailableAsync(ConversationCache c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    await c.GetMessageRepliesAsync(async delegate (ConversationCache message)
                    {
                        if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
                        {
                            return false;
                        }

                        Interlocked.Increment(ref totalMessages);
                        if (message.Attachments.Count() > 0)
                        {
                            await attachmentBuffer.SendAsync(message.Attachments);
                        }

                        return true;
                    });
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "ChannelArchive", "CheckIfMessageRepliesAvailableOrNot", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Sizes one message's attachments in turn. Each attachment with a ContentUrl is counted
        /// before its size is looked up, so a failed lookup still counts the file but adds 0 bytes;
        /// attachments without a ContentUrl are neither counted nor sized. A new SharePoint context
        /// is created and mounted for each attachment URL and disposed after use. An exception ends
        /// the rest of this list and is logged.
        /// </summary>
        private async Task CalculateTeamAttachmentsSizeAsync(List<AttachmentCache> c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    ClientApplicationContext sharePointContext = ClientApplicationContext.Create("00000000-0000-0000-0000-000000000000", archiveHandler.TeamCacheFilePath);
                    foreach (AttachmentCache attach in c)
                    {
                        if (attach.ContentUrl != null)
                        {
                            Interlocked.Increment(ref totalAttachmentFiles);
                            var context = await sharePointContext.CreateSharePointContextAsync(attach.ContentUrl, archiveHandler.SPScopes);
                            using (context)
                            {
                                await context.Web.MountAsync();
                                String sizeXml = await GetItemSizeByUrlAsync(context, attach.ContentUrl);
                                long size = 0;
                                // TryParse fails on null or non-numeric text, so a missing or
                                // failed Length lookup becomes 0 bytes.
                                if (!long.TryParse(sizeXml, out size))
                                {
                                    size = 0;
                                }
                                Interlocked.Add(ref SizeBytes, size);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateTeamAttachmentsSize", new string[]
                {
                    ex.Message
                });
            }
        }

        private async Task<string> GetItemSizeByUrlAsync(SPClaimsContext c, string d)
        {
            try
            {
                Uri uri = new Uri(d);
                string baseUrl = uri.Scheme + "://" + uri.Host;
                string relPath = d.Substring(baseUrl.Length);
                // Single quotes are doubled because the path sits inside an OData string literal,
                // so O'Neil becomes O''Neil.
                var requestUrl = String.Format("{0}/_api/web/GetFileByServerRelativeUrl('{1}')", c.Web.Url.TrimEnd('/'), relPath.Replace("'", "''"));
                var doc = await c.GetDocumentAsyncWithRetry(requestUrl);
                if (doc != null)
                {
                    return doc.CreateNavigator()?.SelectSingleNode("//m:properties//d:Length", SPClaimsContext.DefaultNamespaces)?.Value;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListCache.RestHandler", "GetItemSizeByUrlAsync", new string[]
                {
                    ex.Message
                });
            }
            return null;
        }

        /// <summary>
        /// Handles a Team request: counts the team, then EnumerateChannelsAsync counts and walks
        /// every channel; a failure loading the team is logged and skips it.
        /// </summary>
        private async Task CalculateTeamStatisticsAsync(StatisticsRequest c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    TeamCache teamCache = await c.TeamContext.GetTeamByIdAsync(c.ID);
                    Interlocked.Increment(ref totalTeams);
                    await EnumerateChannelsAsync(teamCache);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateTeamStatisticsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Awaits the team's channel list, then walks each channel's messages in turn through
        /// ProcessChannelMessageAsync. Each channel is counted before its messages are read; an
        /// exception ends the loop for the remaining channels and is logged once.
        /// </summary>
        private async Task EnumerateChannelsAsync(TeamCache c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    List<ChannelCache> channels = await c.Channels;
                    foreach (ChannelCache colCache in channels)
                    {
                        Interlocked.Increment(ref totalChannels);
                        await colCache.GetChannelMessagesAsync(new Func<ConversationCache, Task<bool>>(ProcessChannelMessageAsync));
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "EnumerateChannelsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Routes by the type of the item's list: document library items are sized as files with
        /// versions, all other items by their attachments.
        /// </summary>
        private Task CalculateItemSizeAsync(ItemMessage c)
        {
            if (c.Item.ContainingList.BaseType == SPBaseType.DocumentLibrary)
            {
                return CalculateLibraryFileSizeAsync(c);
            }
            return CalculateListItemSizeAsync(c);
        }

        /// <summary>
        /// Adds the file's size, then each version's size, then the number of versions. Example: a
        /// 10-byte file with versions of 4 and 6 bytes adds 20 bytes and 2 versions. A version
        /// whose Size throws is logged and skipped but still counted. If the job stops mid-loop the
        /// method returns, so sizes already added stay and the version count is not added. A
        /// failure loading versions leaves the file's own size counted.
        /// </summary>
        private async Task CalculateLibraryFileSizeAsync(ItemMessage c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    if (!c.Token.IsCancellationRequested)
                    {
                        SPClaimsContext.WaitIfThrottled();
                        SPItemCache item = c.Item;
                        Interlocked.Add(ref SizeBytes, await item.Size);
                        try
                        {
                            SPClaimsContext.WaitIfThrottled();
                            IList<SPItemVersionCache> list = await item.Versions;
                            int count = list.Count;
                            using (IEnumerator<SPItemVersionCache> enumerator = list.GetEnumerator())
                            {
                                while (enumerator.MoveNext())
                                {
                                    SPItemVersionCache ver = enumerator.Current;
                                    if (!job.CanProceed || !job.HaveLicensedUnits)
                                    {
                                        return;
                                    }
                                    try
                                    {
                                        long fileSize = ver.Size;
                                        Interlocked.Add(ref SizeBytes, fileSize);
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateLibraryFileSizeAsync", new string[]
                                        {
                                            ex.Message
                                        });
                                    }
                                }
                            }
                            Interlocked.Add(ref totalLibraryFileVersions, count);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateLibraryFileSizeAsync", new string[]
                            {
                                "File Versions Size",
                                ex.Message
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateLibraryFileSizeAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Counts all of the item's attachments up front, then adds each attachment's size. If the
        /// job stops partway the loop breaks, so with 3 attachments and a stop after the first, the
        /// count grows by 3 but only the first size is added.
        /// </summary>
        private async Task CalculateListItemSizeAsync(ItemMessage c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    if (!c.Token.IsCancellationRequested)
                    {
                        SPClaimsContext.WaitIfThrottled();
                        IList<SPAttachmentCache> list = await c.Item.Attachments;
                        Interlocked.Add(ref totalAttachmentFiles, list.Count);
                        using (IEnumerator<SPAttachmentCache> enumerator = list.GetEnumerator())
                        {
                            while (enumerator.MoveNext())
                            {
                                SPAttachmentCache attachment = enumerator.Current;
                                if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
                                {
                                    break;
                                }
                                long fileSize = await attachment.Size;
                                Interlocked.Add(ref SizeBytes, fileSize);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateListItemSizeAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Handles a List request: loads the web at c.SourceUrl, finds the list by URL where the
        /// web supports that and otherwise by c.ID, and logs an error under c.ID if none is found.
        /// Unlike EnumerateListAsync, it queues the list even when ItemCount is 0 and does not skip
        /// hidden lists.
        /// </summary>
        private async Task CalculateListStatisticsAsync(StatisticsRequest c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    SPWebCache web = await c.Context.GetWebAsync(c.SourceUrl).ConfigureAwait(false);
                    SPListCache source = null;
                    if (web.HasSupport(SPWebCache.FeatureSupported.GetListByUrl))
                    {
                        source = await web.GetListByUrlAsync(new Uri(c.SourceUrl));
                    }
                    else
                    {
                        source = await web.GetListByIdAsync(c.ID);
                    }
                    if (source == null)
                    {
                        ErrorLogger.GetInstance().WriteError(c.ID, "SharePointStatisticsManager", "CalculateListStatisticsAsync", new string[]
                        {
                            "The source list is not found"
                        });
                    }
                    else
                    {
                        string scanLogFileName;
                        // OneDrive and site-collection jobs name the folder after the site ID.
                        // Other job types use the web ID. The log is named after the list ID. The choice must match
                        // the one in TraverseCalculateWebAsync so both write to the same layout.
                        if (archiveHandler.TypeOfArchive == ArchiveJobType.OneDrive || archiveHandler.TypeOfArchive == ArchiveJobType.SiteCollections)
                        {
                            scanLogFileName = Path.Combine(Product.ArchiveTimestampFolder, web.Context.Site.ID.ToString());
                            scanLogFileName = Path.Combine(scanLogFileName, source.ID.ToString() + ".config");
                        }
                        else
                        {
                            scanLogFileName = Path.Combine(Product.ArchiveTimestampFolder, web.ID.ToString());
                            scanLogFileName = Path.Combine(scanLogFileName, source.ID.ToString() + ".config");
                        }
                        // The writer is prepared here and handed over in the ListMessage;
                        // CalculateListTotalSizeAsync writes to it and disposes it.
                        ItemCsvWriter scanLogWriterService = new ItemCsvWriter();
                        scanLogWriterService.PrepareLogFile(scanLogFileName);
                        // Adds the raw ItemCount, so folders count toward totalFiles as well as
                        // toward the library or list item total below.
                        Interlocked.Add(ref totalFiles, source.ItemCount);
                        if (source.BaseType == SPBaseType.DocumentLibrary)
                        {
                            Interlocked.Add(ref totalLibraryItems, source.ItemCount);
                        }
                        else
                        {
                            Interlocked.Add(ref totalListItems, source.ItemCount);
                        }
                        if (source.BaseType == SPBaseType.DocumentLibrary)
                        {
                            Interlocked.Increment(ref totalLibraries);
                        }
                        else
                        {
                            Interlocked.Increment(ref totalLists);
                        }
                        // SendAsync stays pending while listBuffer is full, which holds this
                        // request's worker until a list scan frees a slot.
                        await listBuffer.SendAsync(new ListMessage(c, source, CancellationToken.None, scanLogWriterService));
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateListStatisticsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Enumerates every item of a queued list through the local ScanItemAsync callback, then
        /// waits for the writer's pending work and disposes it.
        /// </summary>
        private async Task CalculateListTotalSizeAsync(ListMessage c)
        {
            try
            {
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    SPClaimsContext.WaitIfThrottled();
                    SPListCache sourceList = c.List;
                    await sourceList.GetItemsAsync(new Func<SPItemCache, Task<bool>>(ScanItemAsync));
                    // Disposal waits for WhenAllCompleted so that writes started by ExecuteAsync
                    // finish before the writer is closed.
                    await c.ScanLogWriterService.WhenAllCompleted();
                    c.ScanLogWriterService.Dispose();

                    // Per-item callback: writes the item to the scan log, folders included, then
                    // splits by FSObjType, where "1" marks a folder in SharePoint. Library files
                    // are counted and queued for sizing, non-folder list items are queued without
                    // a counter, and folders only increase a folder counter. Returns false without
                    // handling the item once the job stops or the token is cancelled.
                    async Task<bool> ScanItemAsync(SPItemCache item)
                    {
                        if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
                        {
                            return false;
                        }
                        if (c.Token.IsCancellationRequested)
                        {
                            return false;
                        }
                        await c.ScanLogWriterService.ExecuteAsync(item);
                        if (sourceList.BaseType == SPBaseType.DocumentLibrary)
                        {
                            if (item.FSObjType != "1")
                            {
                                Interlocked.Increment(ref totalLibraryFiles);
                                await itemBuffer.SendAsync(new ItemMessage(c.Request, item, c.Token)).ConfigureAwait(false);
                            }
                            else
                            {
                                Interlocked.Increment(ref totalLibraryFolders);
                            }
                        }
                        else if (item.FSObjType != "1")
                        {
                            await itemBuffer.SendAsync(new ItemMessage(c.Request, item, c.Token)).ConfigureAwait(false);
                        }
                        else
                        {
                            Interlocked.Increment(ref totalListFolders);
                        }
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "CalculateListTotalSize", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Handles any request type other than List, Team or Channel: loads the web at c.SourceUrl,
        /// makes sure the timestamp folder exists and starts the recursive traversal there. The web
        /// is loaded before the stop check, so a stopped job still makes that one call.
        /// </summary>
        private async Task CalculateWebStatisticsAsync(StatisticsRequest c)
        {
            try
            {
                SPWebCache web = await c.Context.GetWebAsync(c.SourceUrl).ConfigureAwait(false);
                if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
                {
                    string scanFolderPath = Product.ArchiveTimestampFolder;
                    fileSystem.CreateDirectoryIfNotExists(scanFolderPath);
                    await TraverseCalculateWebAsync(new WebMessage(c, web, CancellationToken.None), scanFolderPath);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPStats", "CalculateWebStatisticsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Depth-first walk: creates this web's folder, queues its lists, then recurses into each
        /// subweb with that folder as parent, giving timestamp/&lt;site or web ID&gt;/&lt;subweb
        /// ID&gt;/.../&lt;list ID&gt;.config. totalSites grows by the number of direct subwebs at
        /// each level: a root with 2 subwebs that each have 1 subweb adds 2 + 1 + 1 = 4. An
        /// exception inside one subweb is logged and the loop moves to the next.
        /// </summary>
        private async Task TraverseCalculateWebAsync(WebMessage message, string d)
        {
            if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
            {
                return;
            }
            SPWebCache web = message.Web;
            StatisticsRequest req = message.Request;
            CancellationToken token = message.Token;
            string webFolderPath;
            // For OneDrive and site-collection jobs the top web's folder is named after the site ID.
            // Subwebs, as in WebArchive, are named after their own web ID, one level deeper.
            if ((archiveHandler.TypeOfArchive == ArchiveJobType.OneDrive || archiveHandler.TypeOfArchive == ArchiveJobType.SiteCollections) && d == Product.ArchiveTimestampFolder)
            {
                // d equals Product.ArchiveTimestampFolder only in the call from
                // CalculateWebStatisticsAsync, because recursive calls pass a web folder; that is
                // how the top web is recognised.
                webFolderPath = Path.Combine(d, web.Context.Site.ID.ToString());
            }
            else
            {
                webFolderPath = Path.Combine(d, web.ID.ToString());
            }
            fileSystem.CreateDirectoryIfNotExists(webFolderPath);
            // Lists are queued before subwebs are visited, and this await ends once each list is
            // handed to listBuffer, not once it is scanned.
            await EnumerateListAsync(message, webFolderPath);
            SPClaimsContext.WaitIfThrottled();
            IEnumerable<SPWebCache> subWebs = await web.Webs;
            int count = subWebs.Count();
            Interlocked.Add(ref totalSites, count);
            using (IEnumerator<SPWebCache> enumerator = subWebs.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    SPWebCache subWeb = enumerator.Current;
                    try
                    {
                        if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
                        {
                            return;
                        }
                        if (token.IsCancellationRequested)
                        {
                            break;
                        }
                        // A subweb whose ID is still Guid.Empty is mounted first, because the
                        // recursive call names its folder after web.ID.
                        if (subWeb.ID.Equals(Guid.Empty))
                        {
                            await subWeb.MountAsync();
                        }
                        await TraverseCalculateWebAsync(new WebMessage(req, subWeb, token), webFolderPath);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPStats", "TraverseCalculateWebAsync", new string[]
                        {
                            ex.Message
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Loads the web's lists and, for each list that is not hidden, prepares its scan log at
        /// d/&lt;list ID&gt;.config, updates the library or list counters, and queues it on
        /// listBuffer when ItemCount is above 0. Hidden lists are skipped without being counted. An
        /// exception for one list is logged with its stack trace and the loop moves on; a failure
        /// loading the lists is logged once.
        /// </summary>
        private async Task EnumerateListAsync(WebMessage c, string d)
        {
            try
            {
                SPClaimsContext.WaitIfThrottled();
                IEnumerable<SPListCache> lists = await c.Web.Lists;
                using (IEnumerator<SPListCache> enumerator = lists.GetEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        SPListCache list = enumerator.Current;
                        if (list.Hidden)
                        {
                            continue;
                        }
                        try
                        {
                            if (!archiveHandler.CanProceed || !archiveHandler.HaveLicensedUnits)
                            {
                                return;
                            }
                            if (c.Token.IsCancellationRequested)
                            {
                                break;
                            }
                            string scanLogFileName = Path.Combine(d, list.ID.ToString() + ".config");
                            ItemCsvWriter scanLogWriterService = new ItemCsvWriter();
                            scanLogWriterService.PrepareLogFile(scanLogFileName);
                            if (list.BaseType == SPBaseType.DocumentLibrary)
                            {
                                Interlocked.Increment(ref totalLibraries);
                                Interlocked.Add(ref totalLibraryItems, list.ItemCount);
                            }
                            else
                            {
                                Interlocked.Increment(ref totalLists);
                                Interlocked.Add(ref totalListItems, list.ItemCount);
                            }
                            Interlocked.Add(ref totalFiles, list.ItemCount);
                            if (list.ItemCount > 0)
                            {
                                await listBuffer.SendAsync(new ListMessage(c.Request, list, c.Token, scanLogWriterService)).ConfigureAwait(false);
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteLine(Guid.Empty, "SPStats", "EnumerateListAsync", new string[]
                            {
                                ex.StackTrace,
                                ex.Message
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPStats", "EnumerateListAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Returns the SendAsync task, which completes with true once RequestBuffer accepts the
        /// request; while the buffer holds ProcessorCount requests it stays pending, so awaiting it
        /// paces the caller.
        /// </summary>
        internal Task PostRequestAsync(StatisticsRequest c, CancellationToken d)
        {
            return RequestBuffer.SendAsync(c);
        }

        private async Task CompleteAsync()
        {
            RequestBuffer.Complete();
            await Task.WhenAll(new Task[]
            {
                RequestBuffer.Completion,
                RequestProcessor.Completion
            }).ConfigureAwait(false);
            listBuffer.Complete();
            await Task.WhenAll(new Task[]
            {
                listBuffer.Completion,
                listProcessor.Completion
            }).ConfigureAwait(false);
            itemBuffer.Complete();
            await Task.WhenAll(new Task[]
            {
                itemBuffer.Completion,
                itemProcessor.Completion
            }).ConfigureAwait(false);
            attachmentBuffer.Complete();
            await Task.WhenAll(new Task[]
            {
                attachmentBuffer.Completion,
                attachmentProcessor.Completion
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Each Total property reads its counter with Interlocked.Read, so the 64-bit value is read
        /// atomically while pipeline workers are still adding to it, even in a 32-bit process.
        /// </summary>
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
                return Interlocked.Read(ref totalLibraryItems);
            }
        }

        internal long TotalListItemsCount
        {
            get
            {
                return Interlocked.Read(ref totalListItems);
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

        /// <summary>
        /// Covers library files and their versions, list item attachments and Teams attachments,
        /// all added into SizeBytes.
        /// </summary>
        internal long TotalSize
        {
            get
            {
                return Interlocked.Read(ref SizeBytes);
            }
        }

        /// <summary>
        /// Includes Teams attachments as well as list item attachments, since both paths add to
        /// totalAttachmentFiles.
        /// </summary>
        internal long TotalListItemAttachmentFiles
        {
            get
            {
                return Interlocked.Read(ref totalAttachmentFiles);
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

        internal long TotalTeamsCount
        {
            get
            {
                return Interlocked.Read(ref totalTeams);
            }
        }

        internal long TotalChannelsCount
        {
            get
            {
                return Interlocked.Read(ref totalChannels);
            }
        }

        internal long TotalMessageCount
        {
            get
            {
                return Interlocked.Read(ref totalMessages);
            }
        }

        internal long TotalLibraryFileVersions
        {
            get
            {
                return Interlocked.Read(ref totalLibraryFileVersions);
            }
        }

        /// <summary>
        /// Callback for the top-level messages of a single Channel request: counts the message,
        /// queues its attachments if any, then walks its replies before returning true. Returns
        /// false without counting once the job stops or runs out of licensed units.
        /// </summary>
        private async Task<bool> ProcessMessageWithRepliesAsync(ConversationCache c)
        {
            if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
            {
                Interlocked.Increment(ref totalMessages);
                if (c.Attachments.Count() > 0)
                {
                    await attachmentBuffer.SendAsync(c.Attachments);
                }
                await CheckIfMessageRepliesAvailableAsync(c);
                return true;
            }
            return false;
        }

        private async Task<bool> ProcessMessageAsync(ConversationCache c)
        {
            if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
            {
                Interlocked.Increment(ref totalMessages);
                if (c.Attachments.Count() > 0)
                {
                    await attachmentBuffer.SendAsync(c.Attachments);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Callback used by EnumerateChannelsAsync for each top-level message in a team's channels;
        /// it takes the same steps as ProcessMessageWithRepliesAsync, replies included.
        /// </summary>
        private async Task<bool> ProcessChannelMessageAsync(ConversationCache c)
        {
            if (archiveHandler.CanProceed && archiveHandler.HaveLicensedUnits)
            {
                Interlocked.Increment(ref totalMessages);
                if (c.Attachments.Count() > 0)
                {
                    await attachmentBuffer.SendAsync(c.Attachments);
                }
                await CheckIfMessageRepliesAvailableAsync(c);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Carries the originating request and a cancellation token from stage to stage, so later
        /// stages can read both.
        /// </summary>
        private abstract class MessageBase
        {
            internal MessageBase(StatisticsRequest c, CancellationToken d)
            {
                BaseRequest = c;
                CancelToken = d;
            }

            internal StatisticsRequest Request
            {
                get
                {
                    return BaseRequest;
                }
            }

            internal CancellationToken Token
            {
                get
                {
                    return CancelToken;
                }
            }

            protected readonly StatisticsRequest BaseRequest;

            protected readonly CancellationToken CancelToken;
        }

        /// <summary>
        /// Pairs a web with its request for one step of TraverseCalculateWebAsync; it is passed
        /// directly and never goes through a Dataflow block.
        /// </summary>
        private sealed class WebMessage : MessageBase
        {
            internal WebMessage(StatisticsRequest c, SPWebCache d, CancellationToken e) : base(c, e)
            {
                web = d;
            }

            internal SPWebCache Web
            {
                get
                {
                    return web;
                }
            }

            private readonly SPWebCache web;
        }

        /// <summary>
        /// Carries the list together with the scan log writer that CalculateListTotalSizeAsync
        /// fills and then disposes.
        /// </summary>
        private sealed class ListMessage : MessageBase
        {
            internal ListMessage(StatisticsRequest c, SPListCache d, CancellationToken e, ItemCsvWriter i) : base(c, e)
            {
                list = d;
                scanLogWriter = i;
            }

            internal SPListCache List
            {
                get
                {
                    return list;
                }
            }

            internal ItemCsvWriter ScanLogWriterService
            {
                get
                {
                    return scanLogWriter;
                }
            }

            private readonly SPListCache list;

            private readonly ItemCsvWriter scanLogWriter;
        }

        /// <summary>
        /// One library file or non-folder list item for CalculateItemSizeAsync; the request and
        /// token are copied on from the list message.
        /// </summary>
        private sealed class ItemMessage : MessageBase
        {
            internal ItemMessage(StatisticsRequest c, SPItemCache d, CancellationToken e) : base(c, e)
            {
                item = d;
            }

            internal SPItemCache Item
            {
                get
                {
                    return item;
                }
            }

            private readonly SPItemCache item;
        }
    }
}
