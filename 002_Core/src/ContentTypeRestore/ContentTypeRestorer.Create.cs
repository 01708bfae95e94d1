/*
 * Rebuilds archived content types on the restore target: at site level with their archived id, or
 * in a list on top of a site parent matched by name, after which the list's columns are linked to
 * them. Each method opens its own client context, and a failure is logged rather than thrown to
 * the caller.
 */
using Core.Archive;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ContentTypeRestore
{
    internal partial class ContentTypeRestorer
    {
        /// <summary>
        /// Creates the archived content type in the target list on its nearest archived parent,
        /// which GetParentContentTypeAsync makes sure exists at site level, then adds its columns.
        /// </summary>
        private async Task CreateListContentTypeAsync(ArchiveContentTypeCache contentType, KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                // Resolved before any context is opened; a null result makes the new list type
                // parentless.
                ArchiveContentTypeCache parentCT = await GetParentContentTypeAsync(preparedItem, contentType.ID);
                using (ClientContext context = _restoreClient.CreateClientContext())
                {
                    List list = context.Web.Lists.GetById(preparedItem.Key);
                    ContentTypeCollection siteContentTypes = context.Web.ContentTypes;
                    context.Load(siteContentTypes);
                    // One round trip fetches the site types so the parent can be matched by name,
                    // case-insensitively; the archived parent id is not used for this lookup.
                    await context.ExecuteQueryAsync();
                    // If no site type carries the parent's name, parent is null as well.
                    ContentType parent = parentCT == null ? null : siteContentTypes.FirstOrDefault(d => string.Equals(d.Name, parentCT.Name, StringComparison.InvariantCultureIgnoreCase));
                    // Enabling content types is only queued here and reaches the server together
                    // with the add below.
                    list.ContentTypesEnabled = true;
                    list.Update();
                    // No Id is passed, unlike the site-level creation, so the list type does not
                    // keep the archived id.
                    list.ContentTypes.Add(new ContentTypeCreationInformation
                    {
                        Name = contentType.Name,
                        Description = contentType.Description,
                        Group = contentType.Group,
                        ParentContentType = parent
                    });
                    await context.ExecuteQueryAsync();
                }
                // Runs after the context is disposed and covers every archived content type of the
                // list, not only this one.
                await UpdateListFieldLinksAsync(preparedItem);
            }
            catch (Exception exception)
            {
                ErrorLogger.DiagnosticsC().WriteError(Guid.Empty, "SPContentTypeRestore", "CreateListContentTypeAsync", contentType.Name, exception.Message);
            }
        }

        /// <summary>
        /// Creates an archived content type at site level, keeping its id, so list content types
        /// can be built on it.
        /// </summary>
        private async Task CreateWebContentTypeAsync(KeyValuePair<Guid, ArchiveListCache> preparedItem, ArchiveContentTypeCache contentType)
        {
            try
            {
                using (ClientContext context = _restoreClient.CreateClientContext())
                {
                    context.Web.ContentTypes.Add(new ContentTypeCreationInformation
                    {
                        Id = contentType.ID,
                        Name = contentType.Name,
                        Description = contentType.Description,
                        Group = contentType.Group
                    });
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.DiagnosticsC().WriteError(Guid.Empty, "SPContentTypeRestore", "CreateWebContentTypeAsync", contentType?.Name, exception.Message);
            }
        }

        /// <summary>
        /// Gives each content type of the target list that matches an archived one by name the
        /// columns the archived one refers to and the list holds, where it lacks them.
        /// </summary>
        private async Task UpdateListFieldLinksAsync(KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                using (ClientContext context = _restoreClient.CreateClientContext())
                {
                    List list = context.Web.Lists.GetById(preparedItem.Key);
                    // Content types and fields are loaded together, so both name lookups below run
                    // locally.
                    context.Load(list.ContentTypes);
                    context.Load(list.Fields);
                    await context.ExecuteQueryAsync();
                    foreach (ArchiveContentTypeCache archiveContentType in await preparedItem.Value.ContentTypes)
                    {
                        ContentType target = list.ContentTypes.FirstOrDefault(d => string.Equals(d.Name, archiveContentType.Name, StringComparison.InvariantCultureIgnoreCase));
                        // Skipped when the list has no type of that name or the archive has no
                        // schema to read.
                        if (target == null || string.IsNullOrEmpty(archiveContentType.SchemaXml))
                            continue;
                        // Malformed XML throws out of the loop, so later content types are skipped
                        // and changes queued since the last server call are dropped.
                        XElement fieldRefs = XElement.Parse(archiveContentType.SchemaXml).Element("FieldRefs");
                        if (fieldRefs == null)
                            continue;
                        context.Load(target.FieldLinks);
                        // One round trip per matched type loads its current links for the
                        // duplicate check; it also sends links queued for the previous type.
                        await context.ExecuteQueryAsync();
                        foreach (XElement fieldRef in fieldRefs.Elements("FieldRef"))
                        {
                            string name = (string)fieldRef.Attribute("Name");
                            // Only columns already on the list qualify, matched by internal name;
                            // a FieldRef without a Name attribute matches nothing.
                            Field field = list.Fields.FirstOrDefault(d => string.Equals(d.InternalName, name, StringComparison.InvariantCultureIgnoreCase));
                            if (field == null || target.FieldLinks.Any(d => string.Equals(d.Name, name, StringComparison.InvariantCultureIgnoreCase)))
                                continue;
                            target.FieldLinks.Add(new FieldLinkCreationInformation { Field = field });
                        }
                        // Passing false keeps the change from being pushed down to child content
                        // types.
                        target.Update(false);
                    }
                    // Sends the links and updates still queued, which at this point are those of
                    // the last matched type.
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.DiagnosticsC().WriteError(Guid.Empty, "SPContentTypeRestore", "UpdateListFieldLinksAsync", exception.Message);
            }
        }
    }
}
