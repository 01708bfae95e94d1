/*
 * Recreates an archived site structure on a live target through the SharePoint client object
 * model. For a web source it walks the archived web tree depth-first. At each web it creates the
 * subweb when the target option asks for a child site, then its lists in dependency order, then
 * each list's fields and content types, and finally hands the web to a later restore stage. For a
 * list source it creates or reuses one list and restores it directly. Instances share state
 * through the restore client: its current context, which creating a subweb switches and which is
 * put back once that subweb's children are done, and its map of live list ids to archived lists,
 * which list creation fills and element restore empties. Errors are logged and swallowed in each
 * method, so one failing web or list does not stop its siblings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using Core.Restore;
using Core.Restore.Models;
using Core.FileSystem;
using Core.Archive;
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Microsoft.SharePoint.Client;

namespace ContentTypeRestore {
    internal sealed class SiteElementCreator
    {
    /// <summary>
    /// Built for each web in CreateSiteAndListsAsync and read by ProceedRestoreAsync on the web
    /// path, so that path must only run after the graph has been built.
    /// </summary>
    private DependencyGraph dependencyGraph;

    private readonly RestoreClient restoreClient;

    private readonly RestoreItem currentItem;

    /// <summary>
    /// This bag is passed, through this instance, to the field and content-type restorers and to
    /// the web and list restore stages. All of them therefore share one bag per web or list.
    /// </summary>
    internal RestoreFieldsBag RestoreFields;

    public SiteElementCreator(RestoreClient client, RestoreItem item)
    {
        restoreClient = client;
        currentItem = item;
        RestoreFields = new RestoreFieldsBag();
    }

    /// <summary>
    /// Chooses the path by source type; any other source type does nothing.
    /// </summary>
    internal async Task RestoreAsync()
    {
        if (currentItem.Source.Type == RestoreSourceType.Web)
        {
            await EnumerateSPStructureAsync();
        }
        else if (currentItem.Source.Type == RestoreSourceType.List)
        {
            await ProcessListOnlyAsync();
        }
    }

    /// <summary>
    /// Entry point for a web source: loads the archived web from its config folder and starts the
    /// recursive walk there. A null cache means there is nothing to restore. An error here ends the
    /// whole walk with one log entry.
    /// </summary>
    private async Task EnumerateSPStructureAsync()
    {
        try
        {
            var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(
                FileSystemFolderTraversalType.RegularFolderTraversal);
            ArchiveWebCache sourceWeb = await ArchiveWebCache.CreateCache(
                fileSystemTraversor.CreateDirectoryCache(currentItem.Source.WebConfigFolderPath));

            if (sourceWeb != null)
            {
                await ProcessAndEnumerateWebAsync(sourceWeb);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "EnumerateSPStructureAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// Each archived subweb gets a fresh creator with the same client and item, so its dependency
    /// graph and field bag do not overwrite the parent's. Each child finishes, with all its own
    /// children, before the next sibling starts. The loop stops as soon as the handler cannot
    /// proceed or has no licensed units.
    /// </summary>
    private async Task EnumerateWebAsync(ArchiveWebCache sourceWeb)
    {
        try
        {
            if (sourceWeb != null)
            {
                var subWebs = await sourceWeb.SubWebs;
                foreach(var web in subWebs)
                {
                    if(!restoreClient.Handler.CanProceed || !restoreClient.Handler.HaveLicensedUnits)
                    {
                        break;
                    }

                    await new SiteElementCreator(restoreClient, currentItem).ProcessAndEnumerateWebAsync(web);
                }
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "EnumerateWebAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// The client's current context is saved first because CreateWebAsync switches the client to
    /// the new subweb. Setting it back afterwards means the next sibling is created under the same
    /// parent rather than under this web.
    /// </summary>
    private async Task ProcessAndEnumerateWebAsync(ArchiveWebCache sourceWeb)
    {
        try
        {
            var context = restoreClient.Context;
            if (await CreateSiteAndListsAsync(sourceWeb))
            {
                // Children are walked only when this web was created or reused, so a web that
                // fails to create skips its whole subtree.
                await EnumerateWebAsync(sourceWeb);
            }
            restoreClient.SetClaimsContext(context);
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "ProcessAndEnumerateWebAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// Returns whether this web is usable. With AsChild that is the result of creating it;
    /// otherwise the current target web is used as it is and logged as Ignored. The steps run in a
    /// fixed order: web permissions, then lists, then the fields and content types of those lists,
    /// and only then the hand-off to the web restore stage.
    /// </summary>
    private async Task<bool> CreateSiteAndListsAsync(ArchiveWebCache sourceWeb)
    {
        bool continueShift = false;
        try
        {
            if (currentItem.Target.SiteOptionType == SiteOptionsType.AsChild)
            {
                continueShift = await CreateWebAsync(sourceWeb);
            }
            else
            {
                UpdateRestoreStatus(sourceWeb, RestoreStatus.Ignored);
                continueShift = true;
            }

            if (continueShift)
            {
                await CreateWebElementsAsync(sourceWeb);

                var allLists = await sourceWeb.AllLists;

                // When the graph resolves, lists are created in its sorted order; when it does
                // not, they are created in archive order.
                dependencyGraph = new DependencyGraph(sourceWeb);
                if (await dependencyGraph.ResolveAsync())
                {
                    foreach (SPDependencyObject list in dependencyGraph.sortedEntries)
                    {
                        if(!restoreClient.Handler.CanProceed || !restoreClient.Handler.HaveLicensedUnits)
                        {
                            break;
                        }

                        // Matches each sorted entry back to its archived list by id.
                        var archiveList = allLists.FirstOrDefault(p => Equals(p.ID, list.Id));

                        var restoredGuid = await CreateListAsync(archiveList);
                    }
                }
                else
                {
                    foreach (var archiveList in allLists)
                    {
                        var restoredGuid = await CreateListAsync(archiveList);
                    }
                }

                // Runs after every list of this web has been created or reused, so the registered
                // map holds all of them.
                await CreateListElementsAsync();
                await ProceedRestoreAsync(sourceWeb, null, RestoreSourceType.Web, Guid.Empty);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "CreateSiteAndListsAsync", new[] { ex.Message });
        }
        return continueShift;
    }

    private async Task CreateWebElementsAsync(ArchiveWebCache archiveWeb)
    {
        try
        {
            var generator = new PermissionsRestorer(restoreClient, archiveWeb);
            await generator.ExecuteAsync();
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "CreateWebElementsAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// Returns the id of the live list that was used. A list with the same title on the target is
    /// reused and logged as Ignored, and its settings are not changed. On an exception the list is
    /// logged as Failed and the method returns whatever id had been found before the failure, which
    /// is Guid.Empty if the lookup itself never completed.
    /// </summary>
    private async Task<Guid> CreateListAsync(ArchiveListCache archiveList)
    {
        restoreClient.Handler.RestoreStats.StatusMessage = $"Restoring '{archiveList.Title}' list...";

        Guid listGuid = Guid.Empty;
        try
        {
            using (ClientContext context = restoreClient.CreateClientContext())
            {
                listGuid = await GetListIdByTitleAsync(archiveList.Title);

                // The title lookup runs on its own client context; Guid.Empty means no list with
                // this title exists on the target.
                if (Equals(listGuid, Guid.Empty))
                {
                    Web web = context.Web;

                    ListCreationInformation listCreation = new ListCreationInformation();

                    listCreation.Title = archiveList.Title;
                    listCreation.Description = archiveList.Description;

                    var listTemplate = await archiveList.SPListTemplate;
                    // The list is created from its template's base type only; moderation, content
                    // types, attachments, folders, versioning and checkout are copied after
                    // creation.
                    listCreation.TemplateType = (int)listTemplate.BaseTemplate;

                    List list = web.Lists.Add(listCreation);
                    // The first query creates the list and the second loads it, so the settings
                    // below are applied to a loaded object.
                    await context.ExecuteQueryAsync();

                    context.Load(list);

                    await context.ExecuteQueryAsync();

                    list.EnableModeration = archiveList.EnableModeration;
                    list.ContentTypesEnabled = await archiveList.ContentTypesEnabled;

                    list.EnableAttachments = archiveList.EnableAttachments;
                    list.EnableFolderCreation = archiveList.EnableFolderCreation;
                    list.EnableVersioning = archiveList.EnableVersioning;
                    list.EnableMinorVersions = archiveList.EnableMinorVersions;
                    list.ForceCheckout = archiveList.ForceCheckout;

                    // Read after the load, so this is the id of the newly created list.
                    listGuid = list.Id;
                    list.Update();

                    context.Load(list);
                    await context.ExecuteQueryAsync();

                    UpdateRestoreStatus(archiveList, RestoreStatus.Done);
                }
                else
                {
                    UpdateRestoreStatus(archiveList, RestoreStatus.Ignored);
                }

                // Registers the live list against its archive so that CreateListElementsAsync
                // restores its fields and content types. The key check keeps a list that is met
                // twice from being added a second time.
                if (listGuid != Guid.Empty && !restoreClient.archiveListCaches.Keys.Contains(listGuid))
                {
                    restoreClient.archiveListCaches.Add(listGuid, archiveList);
                }
                restoreClient.Handler.RestoreStats.StatusMessage = $"Restoring '{archiveList.Title}' permissions...";
                // Permissions are applied to both new and reused lists.
                await ApplyListElementsAsync(archiveList, listGuid);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "CreateListAsync", new[] { archiveList.Title, ex.Message });
            UpdateRestoreStatus(archiveList, RestoreStatus.Failed);
        }

        return listGuid;
    }

    private async Task ApplyListElementsAsync(ArchiveListCache archiveList, Guid listId)
    {
        // Mounts a live view of the list through the client's current context, which after
        // CreateWebAsync points at the restored web.
        SPListCache liveList = await MountListCacheAsync(listId);

        PermissionsRestorer generator = new PermissionsRestorer(restoreClient, archiveList, liveList);
        await generator.ExecuteAsync();
    }
    private async Task<SPListCache> MountListCacheAsync(Guid listId)
    {
        SPListCache liveList = new SPListCache(restoreClient.Context, restoreClient.Context.Web, listId);
        await liveList.MountAsync();
        return liveList;
    }

    /// <summary>
    /// Goes through every list registered in the client's map and restores its fields before its
    /// content types. Clearing the map at the end keeps the next web from processing these lists
    /// again. The loop stops early when the handler cannot proceed or has no licensed units.
    /// </summary>
    private async Task CreateListElementsAsync()
    {
        try
        {
            foreach (KeyValuePair<Guid, ArchiveListCache> p in restoreClient.archiveListCaches)
            {
                if(!restoreClient.Handler.CanProceed || !restoreClient.Handler.HaveLicensedUnits)
                {
                    break;
                }

                restoreClient.Handler.RestoreStats.StatusMessage = $"Restoring '{p.Value.Title}' fields...";
                await new FieldRestorer(restoreClient, currentItem, this).RestoreFieldsAsync(p);

                restoreClient.Handler.RestoreStats.StatusMessage = $"Restoring '{p.Value.Title}' content types...";
                await new ContentTypeRestorer(restoreClient, this).RestoreContentTypesAsync(p);
            }

            restoreClient.archiveListCaches.Clear();
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "CreateListElementsAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// Entry point for a list source: loads the archived web, then the archived list within it.
    /// When the target is the web itself, the list is created there. Otherwise the target id is
    /// taken as an existing list's id, and that list is registered for field and content-type
    /// restore.
    /// </summary>
    private async Task ProcessListOnlyAsync()
    {
        try
        {
            FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            ArchiveWebCache archiveWeb = await ArchiveWebCache.CreateCache(traversor.CreateDirectoryCache(currentItem.Source.WebConfigFolderPath));

            if (archiveWeb != null)
            {
                ArchiveListCache archiveList = await ArchiveListCache.CreateCache(traversor.CreateDirectoryCache(currentItem.Source.ListConfigFolderPath), archiveWeb);
                if (archiveList != null)
                {
                    Guid guid = Guid.Empty;
                    if (IsListCreationNeeded())
                    {
                        guid = await CreateListAsync(archiveList);
                    }
                    else
                    {
                        guid = new Guid(currentItem.Target.ID);

                        //Source Dictionary donot contain Current so need to add it in SourceDictionary
                        //This is used in CreateListElementsAsync to get correct List to process
                        if (guid != Guid.Empty && !restoreClient.archiveListCaches.Keys.Contains(guid))
                        {
                            restoreClient.archiveListCaches.Add(guid, archiveList);
                        }
                    }

                    // Guid.Empty means no list id was obtained, so element restore and the list
                    // restore stage are both skipped.
                    if (!Equals(guid, Guid.Empty))
                    {
                        await CreateListElementsAsync();
                        await ProceedRestoreAsync(archiveWeb, archiveList, RestoreSourceType.List, guid);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "ProcessListOnlyAsync", new[] { ex.Message });
        }
    }

    /// <summary>
    /// For a web, the restore job is posted to the client's processing block, and this method
    /// continues once the block has taken the message, without waiting for the job to run. For a
    /// list, the restore runs here and is awaited.
    /// </summary>
    private async Task ProceedRestoreAsync(ArchiveWebCache archiveWeb, ArchiveListCache archiveList, RestoreSourceType sourceType, Guid listId)
    {
        try
        {
            SPWebCache targetWeb;

            if (sourceType == RestoreSourceType.Web)
            {
                targetWeb = await restoreClient.Context.GetWebAsync(restoreClient.Context.Web.Url);
                await targetWeb.MountAsync();
                // Passes the sorted list entries from this web's dependency graph along with the
                // shared field bag.
                SPWebRestore sPWebRestore = new SPWebRestore(restoreClient, archiveWeb, targetWeb, dependencyGraph.sortedEntries, RestoreFields);
                await DataflowBlock.SendAsync(restoreClient.processingBlock, sPWebRestore);
            }
            else if(sourceType == RestoreSourceType.List)
            {
                var targetList = new SPListCache(restoreClient.Context, restoreClient.Context.Web, listId);
                await targetList.MountAsync();

                SPListRestore sPlistRestore = new SPListRestore(restoreClient, targetList, archiveList, RestoreFields);
                await sPlistRestore.ExecuteAsync();
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "ProceedRestore", new[] { ex.Message });
        }
    }

    /// <summary>
    /// Returns true when the target id equals the id of the current context web: the target is then
    /// a web and the list must be created in it. False means the target id names a list. If parsing
    /// or comparing the id throws, the error is logged and true is returned.
    /// </summary>
    private bool IsListCreationNeeded()
    {
        try
        {
            if (Equals(restoreClient.Context.Web.ID, new Guid(currentItem.Target.ID)))
            {
                return true;
            }
            return false;
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "IsListCreationNeeded", new[] { ex.Message });
        }
        return true;
    }

    /// <summary>
    /// Creates the archived web as a child of the current context web, or reuses an existing child
    /// at the same leaf URL, then switches the client's context to it. If loading the parent or
    /// creating the child throws, the method returns false, logs Failed and leaves the context
    /// unchanged.
    /// </summary>
    private async Task<bool> CreateWebAsync(ArchiveWebCache archiveWeb)
    {
        restoreClient.Handler.RestoreStats.StatusMessage = $"Restoring '{archiveWeb.Title}' site...";

        bool resultFlag = true;
        string webAbsoluteUrl = string.Empty;

        // Keeps only the last path segment: "/sites/a/team" becomes "/team" and then "team".
        string url = archiveWeb.Url.Substring(archiveWeb.Url.LastIndexOf('/')).TrimStart('/').TrimEnd('/');

        using (ClientContext context = restoreClient.CreateClientContext())
        {
            try
            {
                var rootWeb = context.Web;
                context.Load(rootWeb);
                context.ExecuteQuery();

                // The parent URL joined with the leaf, e.g. a parent ending in "/sites/a" and the
                // leaf "team" give ".../sites/a/team".
                string subwebAbsoluteUrl = $"{context.Url.TrimEnd('/')}/{url}";
                bool isSubWebExist = await WebExistsAsync(subwebAbsoluteUrl);

                if (!isSubWebExist)
                {
                    var webCreationInfo = new WebCreationInformation();
                    webCreationInfo.Title = archiveWeb.Title;
                    webCreationInfo.Description = "";
                    webCreationInfo.Url = url;
                    webCreationInfo.WebTemplate = archiveWeb.WebTemplate;
                    webCreationInfo.Language = 1033;
                    // The new web starts with its parent's permissions; the archived permissions
                    // are applied afterwards by CreateWebElementsAsync.
                    webCreationInfo.UseSamePermissionsAsParentSite = true;

                    Web subWeb = rootWeb.Webs.Add(webCreationInfo);
                    context.Load(subWeb);
                    context.ExecuteQuery();
                    try
                    {
                        // Prefers the URL the server reports for the new web. If that URL is
                        // empty, or reading it throws, the URL is rebuilt from the parent URL and
                        // the leaf.
                        if (!string.IsNullOrEmpty(subWeb.Url))
                        {
                            webAbsoluteUrl = subWeb.Url;
                        }
                        else
                        {
                            webAbsoluteUrl = $"{context.Url.TrimEnd('/')}/{url}";
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.Instance().WriteWarning(Guid.Empty, "SPElementCreator", "Web Created", "Error ocurred while retrieving Url", ex.Message);
                    }

                    if (string.IsNullOrEmpty(webAbsoluteUrl))
                    {
                        webAbsoluteUrl = $"{context.Url.TrimEnd('/')}/{url}";
                    }
                }
                else
                {
                    webAbsoluteUrl = subwebAbsoluteUrl;
                }
            }
            catch (Exception ex)
            {
                resultFlag = false;
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "CreateWebAync", new[] { ex.Message });
            }
        }

        if (resultFlag)
        {
            // Web permissions, lists and fields that follow all use the client's current context,
            // so they now act on this web.
            await restoreClient.SetCurrentContextAsync(webAbsoluteUrl);
        }

        // A reused existing web is also logged as Done.
        UpdateRestoreStatus(archiveWeb, resultFlag ? RestoreStatus.Done : RestoreStatus.Failed);
        return resultFlag;
    }

    /// <summary>
    /// Any exception while loading the web at that URL counts as "does not exist", including errors
    /// that have nothing to do with existence.
    /// </summary>
    private async Task<bool> WebExistsAsync(string url)
    {
        using (ClientContext context = restoreClient.CreateClientContext(url))
        {
            try
            {
                var rootWeb = context.Web;
                context.Load(rootWeb);
                await context.ExecuteQueryAsync();
                return true;
            }
            catch (Exception) { }
        }
        return false;
    }

    /// <summary>
    /// GetByTitle only fails when the query runs, so a missing title shows up as an exception and
    /// becomes Guid.Empty. Any other query error gives the same result.
    /// </summary>
    private async Task<Guid> GetListIdByTitleAsync(string title)
    {
        using (ClientContext context = restoreClient.CreateClientContext())
        {
            try
            {
                Microsoft.SharePoint.Client.Web web = context.Web;

                List list = web.Lists.GetByTitle(title);
                context.Load(list);

                await context.ExecuteQueryAsync();
                return list.Id;
            }
            catch (Exception)
            {
                return Guid.Empty;
            }
        }
    }
    /// <summary>
    /// Writes one log entry for a list outcome. The entry starts as a success and is changed for
    /// Failed and Ignored; any other status writes nothing. Because the method is async void,
    /// callers cannot await it, so the log write may finish after the caller has moved on; its
    /// exceptions are caught and logged here.
    /// </summary>
    internal async void UpdateRestoreStatus(ArchiveListCache list, RestoreStatus status)
    {
        try
        {
            RestoreLogEntry restoreItem = new RestoreLogEntry()
            {
                Name = list.Title,
                TargetUrl = restoreClient.Context.Web.Url,
                Modified = System.DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                Size = 0,
                UIVersionString = "",
                Remarks = "List restored successfully",
                ActionResult = (int)status,
                Status = "Done"
            };

            if (status == RestoreStatus.Done)
            {
                await restoreClient.WriteItemLogAsync(restoreItem);

                // A Done list raises the library count or the list count by its base type.
                // Interlocked makes each increment atomic on the stats object shared through the
                // handler.
                if (list.BaseType == SPBaseType.DocumentLibrary)
                {
                    System.Threading.Interlocked.Increment(ref restoreClient.Handler.RestoreStats.LibrariesRestoredCount);
                }
                else
                {
                    System.Threading.Interlocked.Increment(ref restoreClient.Handler.RestoreStats.ListsRestoredCount);
                }
            }
            else if (status == RestoreStatus.Failed)
            {
                restoreItem.Status = "Failed";
                restoreItem.Remarks = "List restore failed";
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
            else if (status == RestoreStatus.Ignored)
            {
                restoreItem.Status = "Ignored";
                restoreItem.Remarks = "List already exists";
                System.Threading.Interlocked.Increment(ref restoreClient.Handler.RestoreStats.LibrariesRestoredCount);
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "UpdateRestoreStatus", "List",
            ex.Message, list.Title, status.ToString());
        }
    }

    /// <summary>
    /// Same pattern for webs: the entry starts as a success, and only Done raises the sites count.
    /// Any status other than Done, Failed or Ignored writes nothing.
    /// </summary>
    internal async void UpdateRestoreStatus(ArchiveWebCache web, RestoreStatus status)
    {
        try
        {
            RestoreLogEntry restoreItem = new RestoreLogEntry()
            {
                Name = web.Title,
                TargetUrl = restoreClient.Context.Web.Url,
                Modified = System.DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                Size = 0,
                UIVersionString = "",
                Remarks = "Web restored successfully",
                ActionResult = (int)status,
                Status = "Done"
            };

            if (status == RestoreStatus.Done)
            {
                await restoreClient.WriteItemLogAsync(restoreItem);
                System.Threading.Interlocked.Increment(ref restoreClient.Handler.RestoreStats.SitesRestoredCount);
            }
            else if (status == RestoreStatus.Failed)
            {
                restoreItem.Status = "Failed";
                restoreItem.Remarks = "Web restore failed";
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
            else if (status == RestoreStatus.Ignored)
            {
                restoreItem.Status = "Ignored";
                restoreItem.Remarks = "Web already exists";
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "UpdateRestoreStatus", "Web",
            ex.Message, web.Title, status.ToString());
        }
    }

    /// <summary>
    /// For fields, a Failed entry uses the caller's remarks when they are given and a generic text
    /// otherwise. Ignored means the field already exists. No counters change for fields.
    /// </summary>
    internal async void UpdateRestoreStatus(ArchiveFieldCache field, RestoreStatus status, string remarks = "")
    {
        try
        {
            RestoreLogEntry restoreItem = new RestoreLogEntry()
            {
                Name = field.DisplayName,
                TargetUrl = restoreClient.Context.Web.Url,
                Modified = System.DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                Size = 0,
                UIVersionString = "",
                Remarks = "Field restored successfully",
                ActionResult = (int)status,
                Status = "Done"
            };

            if (status == RestoreStatus.Done)
            {
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
            else if (status == RestoreStatus.Failed)
            {
                restoreItem.Status = "Failed";
                restoreItem.Remarks = remarks == "" ? "Field restore failed" : remarks;
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
            else if (status == RestoreStatus.Ignored)
            {
                restoreItem.Status = "Ignored";
                restoreItem.Remarks = "Field already exists";
                await restoreClient.WriteItemLogAsync(restoreItem);
            }
        }
        catch (Exception ex)
        {
            ErrorLogger.Instance().WriteError(Guid.Empty, "SPElementCreator", "UpdateRestoreStatus", "Field",
            ex.Message, field.DisplayName, status.ToString());
        }
    }
}
}
