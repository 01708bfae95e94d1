/*
 * Archives one SharePoint list to disk: it writes the list's configuration files and streams each
 * list item through a three-stage dataflow pipeline that archives folders and files. A constructor
 * fixes the output folder layout and builds the pipeline. ArchiveAsync then runs Prepare to create
 * the folders and log file, starts ArchiveConfigAsync on the thread pool, and feeds items into the
 * pipeline through ArchiveItemsAsync. CompleteArchiveAsync then drains the pipeline and waits for
 * the log writer. The client's CanProceed and HaveLicensedUnits flags are checked again at each
 * stage, so a stop request ends the work early without raising an error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using System.Xml;
using System.Xml.XPath;
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Utilities;
using Diagnostics2;
using Pelvera.SharePoint.Core;

namespace ArchiveLogging
{
    internal class SPListArchive : SPObjectArchiveBase
    {
        /// <summary>
        /// Entry stage of the pipeline, bounded to the processor count so that SendAsync waits
        /// instead of queuing without limit while item enumeration runs ahead of uploads.
        /// </summary>
        private BufferBlock<SPItemArchive> bufferBlock;

        /// <summary>
        /// Middle stage that archives folder items and passes every item, folder or not, on to
        /// actionBlock.
        /// </summary>
        private TransformBlock<SPItemArchive, SPItemArchive> transformBlock;

        /// <summary>
        /// Final stage that archives the non-folder items, so each item is archived exactly once
        /// across the two stages.
        /// </summary>
        private ActionBlock<SPItemArchive> actionBlock;

        private readonly ArchiveClient client;

        /// <summary>
        /// Set only by the WebArchive constructor; while it is null, ArchiveConfigAsync also writes
        /// the parent web's configuration.
        /// </summary>
        private readonly WebArchive webArchive;

        private readonly SPListCache list;

        private readonly ArchiveLogWriterService logWriterService;

        private readonly string webFolderPath;

        private readonly string webFolderConfigPath;

        private readonly string listFolderPath;

        private readonly string listConfigFolderPath;

        internal ArchiveClient Client
        {
            get { return client; }
        }

        internal ArchiveLogWriterService LogWriterService
        {
            get { return logWriterService; }
        }

        internal string WebFolderPath
        {
            get { return webFolderPath; }
        }

        internal string WebFolderConfigPath
        {
            get { return webFolderConfigPath; }
        }

        internal string ListFolderPath
        {
            get { return listFolderPath; }
        }

        internal string ListConfigFolderPath
        {
            get { return listConfigFolderPath; }
        }

        /// <summary>
        /// Builds a standalone list archive. For OneDrive and site-collection jobs the web folder
        /// is named after the site collection ID, and for other jobs after the parent web ID.
        /// Either way it sits directly under the archive timestamp folder, and the list folders
        /// nest inside it.
        /// </summary>
        internal SPListArchive(ArchiveClient c, SPListCache d)
            : base(c, d.ID, d.Title)
        {
            this.client = c;
            this.list = d;
            this.logWriterService = new ArchiveLogWriterService(this);
            if (this.client.Handler.TypeOfArchive == ArchiveJobType.OneDrive ||
                this.client.Handler.TypeOfArchive == ArchiveJobType.SiteCollections)
            {
                this.webFolderPath = Path.Combine(Product.ArchiveTimestampFolder, this.list.ParentWeb.Context.Site.ID.ToString());
                this.webFolderConfigPath = Path.Combine(Product.ArchiveTimestampFolder,
                    this.list.ParentWeb.Context.Site.ID.ToString() + ".config");
            }
            else
            {
                this.webFolderPath = Path.Combine(Product.ArchiveTimestampFolder, this.list.ParentWeb.ID.ToString());
                this.webFolderConfigPath = Path.Combine(Product.ArchiveTimestampFolder, this.list.ParentWeb.ID.ToString() + ".config");
            }

            // List data goes in a folder named by the list ID, and its configuration goes in a
            // sibling "<id>.config" folder under the same web folder.
            this.listFolderPath = Path.Combine(this.webFolderPath, this.list.ID.ToString());
            this.listConfigFolderPath = Path.Combine(this.webFolderPath, this.list.ID.ToString() + ".config");
            this.InitializePipeline();
        }

        /// <summary>
        /// Builds a list archive that belongs to a WebArchive and reuses that web's folder paths.
        /// Because webArchive is then non-null, web-level configuration is left to the WebArchive.
        /// </summary>
        internal SPListArchive(WebArchive c, SPListCache d)
            : base(c.Client, d.ID, d.Title)
        {
            this.webArchive = c;
            this.list = d;
            this.client = c.Client;
            this.logWriterService = new ArchiveLogWriterService(this);
            this.webFolderPath = c.WebFolderPath;
            this.webFolderConfigPath = c.WebFolderConfigPath;
            this.listFolderPath = Path.Combine(this.webFolderPath, this.list.ID.ToString());
            this.listConfigFolderPath = Path.Combine(this.webFolderPath, this.list.ID.ToString() + ".config");
            this.InitializePipeline();
        }

        /// <summary>
        /// Wires buffer -&gt; transform -&gt; action with completion propagation, so a single
        /// Complete on bufferBlock eventually completes actionBlock. The pipeline must be built
        /// before any item is sent, which is why both constructors call this last.
        /// </summary>
        private void InitializePipeline()
        {
            this.bufferBlock =
                new BufferBlock<SPItemArchive>(new DataflowBlockOptions()
                {
                    BoundedCapacity = Environment.ProcessorCount
                });
            // TransformBlock keeps its input order on output by default. A file queued after a
            // folder therefore reaches actionBlock only after that folder's archive call has
            // finished, even though several transforms run in parallel.
            this.transformBlock = new TransformBlock<SPItemArchive, SPItemArchive>(async item =>
            {
                if (item.IsFolder)
                {
                    // Blocks the worker while the SharePoint client is throttled before issuing
                    // the next archive request.
                    SPClaimsContext.WaitIfThrottled();
                    await item.ArchiveItemAsync();
                }

                return item;
            }, new ExecutionDataflowBlockOptions()
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = Core.Settings.ThresholdSettings.MaxDegreeOfParallelism,
            });
            this.actionBlock = new ActionBlock<SPItemArchive>(async item =>
            {
                if (!item.IsFolder)
                {
                    SPClaimsContext.WaitIfThrottled();
                    await item.ArchiveItemAsync();
                }
            }, new ExecutionDataflowBlockOptions()
            {
                BoundedCapacity = Convert.ToInt16(Product.RepoSettings.Threshold.MaxConcurrentFileUploadCount),
                MaxDegreeOfParallelism = Core.Settings.ThresholdSettings.MaxDegreeOfParallelism,
            });
            // PropagateCompletion lets CompleteArchiveAsync wait on actionBlock alone for the
            // whole chain; without it the downstream blocks would never complete.
            this.bufferBlock.LinkTo(this.transformBlock,
                new DataflowLinkOptions() {PropagateCompletion = true});
            this.transformBlock.LinkTo(this.actionBlock,
                new DataflowLinkOptions() {PropagateCompletion = true});
        }

        /// <summary>
        /// Creates the timestamp, web, list and both config folders, then prepares the log file.
        /// The ".config" paths are created as directories because configuration files are written
        /// inside them. It returns false if any step throws, and in that case the error is logged
        /// and the archive is skipped.
        /// </summary>
        private bool Prepare()
        {
            bool flag;
            try
            {
                FileHandler.CreateDirectoryIfNotExists(Product.ArchiveTimestampFolder);
                FileHandler.CreateDirectoryIfNotExists(this.webFolderPath);
                FileHandler.CreateDirectoryIfNotExists(this.webFolderConfigPath);
                FileHandler.CreateDirectoryIfNotExists(this.listFolderPath);
                FileHandler.CreateDirectoryIfNotExists(this.listConfigFolderPath);
                flag = this.logWriterService.PrepareLogFile();
            }
            catch (Exception ex)
            {
                flag = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "PrepareAsync", new string[] {ex.Message});
            }

            return flag;
        }

        /// <summary>
        /// Runs the whole list archive. Configuration export runs concurrently with item streaming
        /// and is awaited only after the pipeline has drained. Counters are bumped only for visible
        /// lists, split between document libraries and other lists, and any exception ends up in
        /// the error log rather than propagating.
        /// </summary>
        internal async Task ArchiveAsync()
        {
            try
            {
                if (!this.Prepare())
                {
                    return;
                }

                if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
                {
                    return;
                }

                this.client.ArchiveStats.statusMessage = string.Concat("Archiving '", this.list.Title, "'...");
                // Task.Run starts config export on the thread pool so it overlaps with item
                // enumeration; ArchiveConfigAsync catches its own errors, so awaiting configTask
                // later does not throw for them.
                Task configTask = Task.Run(() => this.ArchiveConfigAsync());
                await this.ArchiveItemsAsync();
                // Must follow ArchiveItemsAsync: completing the buffer before all items are sent
                // would make later SendAsync calls be declined.
                await this.CompleteArchiveAsync();
                await configTask;
                if (!this.list.Hidden)
                {
                    if (this.list.BaseType == SPBaseType.DocumentLibrary)
                    {
                        Interlocked.Increment(ref this.client.ArchiveStats.librariesExportedCount);
                    }
                    else
                    {
                        Interlocked.Increment(ref this.client.ArchiveStats.listsExportedCount);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "ArchiveListAsync",
                    new string[] {ex.Message});
            }
        }

        /// <summary>
        /// Writes web-level configuration when there is no owning WebArchive, then list-level
        /// configuration. The extra files depend on the API handler: the REST handler adds site
        /// groups, user info and Site.xml at web level and ServerRelativeUrl.xml at list level. The
        /// client object model handler writes user info through SOAP and exports the list template.
        /// Any exception stops the remaining writes and is logged with the list ID and title.
        /// </summary>
        private async Task ArchiveConfigAsync()
        {
            try
            {
                if ((!this.client.CanProceed ? true : !this.client.HaveLicensedUnits))
                {
                    return;
                }
                else
                {
                    string str;
                    if (this.webArchive == null)
                    {
                        await this.WriteWebMetadataAsync(this.list.ParentWeb, this.webFolderConfigPath);
                        str = Path.Combine(this.webFolderConfigPath, "Web.xml");
                        await this.WriteTextFileAsync(str, await this.list.ParentWeb.SchemaXml);
                        str = null;
                        str = Path.Combine(this.webFolderConfigPath, "ContentTypes.xml");
                        await this.WriteTextFileAsync(str, await this.list.ParentWeb.ContentTypesSchemaXml);
                        str = null;
                        str = Path.Combine(this.webFolderConfigPath, "Fields.xml");
                        await this.WriteTextFileAsync(str, await this.list.ParentWeb.FieldsSchemaXml);
                        str = null;
                        if (this.list.Context.ApiHandlerType == WebApiHandlerType.AtmosphereRest)
                        {
                            await this.WriteSiteGroupsRestAsync(this.list.Context, this.webFolderConfigPath);
                            await this.WriteSiteUserInfoUsingRestAsync(this.list.Context, this.webFolderConfigPath);
                            await this.WriteTextFileAsync(Path.Combine(this.webFolderConfigPath, "Site.xml"), this.list.Context.Site.SiteSchemaXml);
                        }
                        else if (this.list.Context.ApiHandlerType == WebApiHandlerType.SharePointClientObjectModel)
                        {
                            await this.WriteSiteUserInfoUsingSoapAsync(this.list.ParentWeb, this.webFolderConfigPath);
                        }

                        await this.WriteWebRolePermissionsAsync(this.list.ParentWeb, this.webFolderConfigPath);
                    }

                    await this.WriteListMetadataAsync(this.list, this.listConfigFolderPath);
                    await this.WriteListRolePermissionsAsync(this.list, this.listConfigFolderPath);
                    str = Path.Combine(this.listConfigFolderPath, "List.xml");
                    await this.WriteTextFileAsync(str, await this.list.SchemaXml);
                    str = null;
                    // The list image is saved as List.png beside the XML schema files.
                    await this.DownloadImageAsync(Path.Combine(this.listConfigFolderPath, "List.png"), this.list.ImageUrl);
                    str = Path.Combine(this.listConfigFolderPath, "Fields.xml");
                    await this.WriteTextFileAsync(str, await this.list.FieldsSchemaXml);
                    str = null;
                    str = Path.Combine(this.listConfigFolderPath, "ContentTypes.xml");
                    await this.WriteTextFileAsync(str, await this.list.ContentTypesSchemaXml);
                    str = null;
                    str = Path.Combine(this.listConfigFolderPath, "Views.xml");
                    await this.WriteTextFileAsync(str, await this.list.ViewsSchemaXml);
                    str = null;
                    if (this.list.Context.ApiHandlerType == WebApiHandlerType.AtmosphereRest)
                    {
                        str = Path.Combine(this.listConfigFolderPath, "ServerRelativeUrl.xml");
                        await this.WriteTextFileAsync(str, await this.list.ServerRelativeUrlSchemaXml);
                        str = null;
                    }
                    else if (this.list.Context.ApiHandlerType == WebApiHandlerType.SharePointClientObjectModel)
                    {
                        await this.WriteBaseTemplateFileAsync();
                    }

                    // Term sets are written last because they need the field list and one
                    // term-store call per taxonomy field.
                    await this.WriteTermSetsAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.list.ID, "SPListArchive", "ArchiveConfigAsync",
                    new string[] {this.list.Title, ex.Message});
            }
        }

        /// <summary>
        /// Collects the term set ID of every field whose type starts with "TaxonomyFieldType",
        /// case-insensitively, and writes each set's terms to
        /// "&lt;InternalName&gt;-&lt;TermSetId&gt;.xml". For example, a field "Dept" with term set
        /// "ts1" gives "Dept-ts1.xml". It then writes Taxonomy.xml with details for all the
        /// collected IDs, even when that list is empty.
        /// </summary>
        private async Task WriteTermSetsAsync()
        {
            try
            {
                List<string> termSetIds = new List<string>();
                foreach (SPFieldCache field in await this.list.Fields)
                {
                    // Errors are caught per field, so one failing term set does not stop the
                    // remaining fields from being written.
                    try
                    {
                        if (!this.client.CanProceed || !this.client.HaveLicensedUnits)
                        {
                            // This return leaves the whole method, so Taxonomy.xml is not written
                            // when the client stops mid-loop.
                            return;
                        }

                        if (field.FieldType.StartsWith("TaxonomyFieldType", StringComparison.InvariantCultureIgnoreCase))
                        {
                            ErrorLogger.GetInstance().WriteLine(this.list.ID, "SPListArchive", "ArchiveConfigAsync",
                                new string[]
                                {
                                    this.list.Title, field.DisplayName, field.TermSetId, field.TermSetName
                                });
                            // The ID is recorded before the terms are fetched, so Taxonomy.xml
                            // still lists a term set whose term download failed.
                            termSetIds.Add(field.TermSetId);
                            string terms = await this.list.Context.GetAllTermsAsync(this.list.ParentWeb, field.TermStoreId, field.TermSetId);
                            await this.WriteTextFileAsync(
                                Path.Combine(this.listConfigFolderPath,
                                    string.Concat(field.InternalName, "-", field.TermSetId, ".xml")), terms);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "WriteTermSetsAsync",
                            new string[] {field.DisplayName, field.InternalName, ex.Message});
                    }
                }

                Taxonomy taxonomy = new Taxonomy();
                // Taxonomy details come through the client's context, while the terms themselves
                // come through the list's context.
                taxonomy.Details = await this.client.Context.GetTaxonomyDetailsAsync(termSetIds);
                await XmlSerializationManager<Taxonomy>.SerializeAsync(taxonomy, Path.Combine(this.listConfigFolderPath, "Taxonomy.xml"));
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "WriteTermSetsAsync",
                    new string[] {ex.Message});
            }
        }

        /// <summary>
        /// Writes RoleAssignments.xml only for lists with unique permissions; lists that inherit
        /// permissions get no file.
        /// </summary>
        private async Task WriteListRoleAssignmentsAsync(SPListCache list, string listConfigFolderPath)
        {
            try
            {
                if (await list.HasUniquePermissions)
                {
                    string str = Path.Combine(listConfigFolderPath, "RoleAssignments.xml");
                    await this.WriteTextFileAsync(str, await list.RoleAssignmentsSchemaXml);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.list.ID, "SPListArchive", "WriteListRoleAssignmentsAsync",
                    new string[] {this.list.Title, ex.Message});
            }
        }

        /// <summary>
        /// Exports the list template by POSTing ExportList to owssvr.dll and saves the first List
        /// element of the reply as ListTemplate.xml. The trailing slash is trimmed from the web
        /// URL, so "/sites/a/" becomes "/sites/a/_vti_bin/owssvr.dll?...". A non-success status
        /// writes nothing and logs nothing.
        /// </summary>
        private async Task WriteBaseTemplateFileAsync()
        {
            try
            {
                string str = string.Format("{0}/_vti_bin/owssvr.dll?Cmd=ExportList&List={1}",
                    this.list.ParentWeb.ServerRelativeUrl.TrimEnd(new char[] {'/'}), this.list.ID);
                HttpResponseMessage httpResponseMessage =
                    await this.list.Context.PostAsync(str, new StringContent(string.Empty));
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    using (Stream stream = await httpResponseMessage.Content.ReadAsStreamAsync())
                    {
                        // DTDs are ignored and no resolver is set, so the parser fetches no
                        // external DTD or entity while reading the response.
                        XmlReaderSettings settings = new XmlReaderSettings
                        {
                            DtdProcessing = DtdProcessing.Ignore,
                            XmlResolver = null
                        };
                        using (XmlReader reader = XmlReader.Create(stream, settings))
                        {
                            XPathNavigator xPathNavigator = new XPathDocument(reader).CreateNavigator()
                                .SelectSingleNode("//List");
                            await this.WriteTextFileAsync(Path.Combine(this.listConfigFolderPath, "ListTemplate.xml"), xPathNavigator.OuterXml);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(this.list.ID, "SPListArchive", "WriteBaseTemplateFileAsync",
                    new string[] {this.list.Title, ex.Message});
            }
        }

        /// <summary>
        /// Enumerates the list's items and sends each one to the pipeline, updating the status
        /// message with the item's name. The callback returns false once the client can no longer
        /// proceed or has no licensed units, and that result is handed back to GetItemsAsync.
        /// </summary>
        private async Task ArchiveItemsAsync()
        {
            try
            {
                if ((!this.client.CanProceed ? true : !this.client.HaveLicensedUnits))
                {
                    return;
                }

                await this.list.GetItemsAsync(async item =>
                {
                    string str = await item.Name;
                    this.client.ArchiveStats.statusMessage = string.Concat("Archiving '", str, "'...");
                    if (this.client.CanProceed && this.client.HaveLicensedUnits)
                    {
                        // SendAsync waits while bufferBlock is at capacity, which throttles
                        // enumeration to the speed of the archive stages.
                        await DataflowBlock.SendAsync<SPItemArchive>(this.bufferBlock, new SPItemArchive(this, item));
                        return true;
                    }

                    return false;
                });
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "ArchiveItemsAsync",
                    new string[] {ex.Message});
            }
        }

        /// <summary>
        /// Signals that no more items will come, then waits until the buffer has emptied and the
        /// final stage has finished. After that it waits for pending log writes, so the log covers
        /// every archived item. If a block faults, its exception is logged here and the log-writer
        /// wait is skipped.
        /// </summary>
        private async Task CompleteArchiveAsync()
        {
            try
            {
                if (this.bufferBlock != null)
                {
                    this.bufferBlock.Complete();
                    await Task.WhenAll(new Task[]
                    {
                        this.bufferBlock.Completion,
                        this.actionBlock.Completion
                    }).ConfigureAwait(false);
                }

                await this.logWriterService.WhenAllCompleted();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListArchive", "CompleteArchiveAsync",
                    new string[] {ex.Message});
            }
        }

        private Task RunArchiveConfigAsync()
        {
            return this.ArchiveConfigAsync();
        }

        /// <summary>
        /// Queues a single item the same way as the callback in ArchiveItemsAsync. It returns false
        /// without queuing when the client cannot proceed or has no licensed units.
        /// </summary>
        private async Task<bool> QueueItemAsync(SPItemCache item)
        {
            bool flag;
            string str = await item.Name;
            this.client.ArchiveStats.statusMessage = string.Concat("Archiving '", str, "'...");
            if ((!this.client.CanProceed ? true : !this.client.HaveLicensedUnits))
            {
                flag = false;
            }
            else
            {
                await DataflowBlock.SendAsync<SPItemArchive>(this.bufferBlock, new SPItemArchive(this, item));
                flag = true;
            }

            return flag;
        }

        /// <summary>
        /// Plain holder for an item's modified time, created time, folder path and ID, all kept as
        /// strings.
        /// </summary>
        internal class ItemInfo
        {
            public string TimeLastModified
            {
                get;
                set;
            }

            public string TimeCreated
            {
                get;
                set;
            }

            public string FolderPath
            {
                get;
                set;
            }

            public string ItemId
            {
                get;
                set;
            }

            public ItemInfo()
            {
            }
        }
    }
}
