/*
 * Restores archived content types for one list: each archived type is matched by name against the
 * live list and its parent web, then either created on the list or, when found, followed by a
 * field-link update of the list. RestoreContentTypesAsync is the entry point and loads the web's
 * cached content types into _webContentTypes before enumeration starts. GetParentContentTypeAsync
 * walks a content type ID back to an ancestor held in that same cache and creates the ancestor on
 * the web when it is missing. Each method catches and logs its own exceptions, so none reach the
 * caller.
 */
using Core.Archive;
using Core.Restore;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core;

namespace ContentTypeRestore
{
    internal partial class ContentTypeRestorer
    {
        private readonly RestoreClient _restoreClient;
        /// <summary>
        /// Replaced, not merged, on every call to RestoreContentTypesAsync with the parent web's
        /// cached content types.
        /// </summary>
        private List<ArchiveContentTypeCache> _webContentTypes;
        private readonly SiteElementCreator _elementCreator;
        private bool _processed;

        public ContentTypeRestorer(RestoreClient client, SiteElementCreator elementCreator)
        {
            _restoreClient = client;
            _elementCreator = elementCreator;
        }

        internal async Task RestoreContentTypesAsync( KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                _webContentTypes = await preparedItem.Value.ParentWeb.ContentTypeInfoCache;
                await EnumerateContentTypesAsync( preparedItem);
            }
            catch ( Exception exception)
            {
                ErrorLogger.DiagnosticsC().WriteError( Guid.Empty, "SPContentTypeRestore", "ExecuteAsync", exception.Message);
            }
        }

        private async Task EnumerateContentTypesAsync( KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                foreach (var contentType in await preparedItem.Value.ContentTypes)
                {
                    // A match on either the list or its web leads to the field-link update, which
                    // is called once per matched type and is given the whole list item rather than
                    // the type.
                    if (!await IsContentTypeAvailableAsync( contentType, preparedItem))
                    {
                        await CreateListContentTypeAsync( contentType, preparedItem);
                    }
                    else { await UpdateListFieldLinksAsync( preparedItem); }
                }
            }
            catch ( Exception exception)
            {
                ErrorLogger.DiagnosticsC().WriteError( Guid.Empty, "SPContentTypeRestore", "EnumerateContentTypesAsync", exception.Message);
            }
        }

        private async Task<bool> IsContentTypeAvailableAsync( ArchiveContentTypeCache contentType, KeyValuePair<Guid, ArchiveListCache> preparedItem)
        {
            try
            {
                var context = _restoreClient.Context;
                // The web is found by the context URL and the list by the GUID key of the prepared
                // item.
                var web = await context.GetWebAsync(context.Web.Url);
                var list = await web.GetListByIdAsync(preparedItem.Key);
                var sharePointCTypes = await list.ContentTypes;
                var list2 = await list.ParentWeb.ContentTypes;
                // Names are compared case-insensitively, so types differing only in case count as
                // present.
                return (from d in sharePointCTypes
                        where string.Equals(d.Name, contentType.Name, StringComparison.InvariantCultureIgnoreCase)
                        select d).FirstOrDefault() != null || (from d in list2
                                                               where string.Equals(d.Name, contentType.Name, StringComparison.InvariantCultureIgnoreCase)
                                                               select d).FirstOrDefault() != null;
            }
            catch ( Exception exception)
            {
                // Returning false makes the caller treat the type as missing and try to create it.
                ErrorLogger.DiagnosticsC().WriteError(Guid.Empty, "SPContentTypeRestore", "ISContentTypeAvailable", exception.Message);
                return false;
            }
        }

        private async Task<ArchiveContentTypeCache> GetParentContentTypeAsync(KeyValuePair<Guid, ArchiveListCache> preparedItem, string ctId)
        {
            ArchiveContentTypeCache parentCT = null;
            try
            {
                var parentWeb = preparedItem.Value.ParentWeb;
                var contentTypeId = ctId;
                // IDs longer than 32 characters lose a 32-character tail, so a 40-character ID
                // yields its first 8 as the parent candidate; shorter IDs are tried whole first.
                var idSuffixLength = 32;
                var parentCTId = string.Empty;
                if (contentTypeId.Length > idSuffixLength)
                {
                    parentCTId = contentTypeId.Substring(0, contentTypeId.Length - idSuffixLength);
                }
                else
                {
                    parentCTId = contentTypeId;
                }
                var webContentTypes = await parentWeb.ContentTypeInfoCache;
                parentCT = webContentTypes.FirstOrDefault((ArchiveContentTypeCache x) => string.Equals(x.ID, parentCTId, StringComparison.InvariantCultureIgnoreCase));
                if (parentCT == null)
                {
                    // Fallback step of two characters, so an 8-character ID yields its first 6.
                    parentCTId = contentTypeId.Substring(0, contentTypeId.Length - 2);
                }
                // Runs even when the first lookup matched; parentCTId is then unchanged, so the
                // same entry is found again.
                parentCT = webContentTypes.FirstOrDefault((ArchiveContentTypeCache x) => string.Equals(x.ID, parentCTId, StringComparison.InvariantCultureIgnoreCase));
                if (parentCT == null)
                {
                    // Recursion keeps trimming until a cached entry matches; once an ID is shorter
                    // than two characters Substring throws, and that call logs the error and
                    // returns null.
                    parentCT = await GetParentContentTypeAsync(preparedItem, parentCTId);
                }
                // The ancestor is created on the web when no list or web type carries its name.
                if (!await IsContentTypeAvailableAsync(parentCT, preparedItem))
                {
                    await CreateWebContentTypeAsync(preparedItem, parentCT);
                }
            }
            catch ( Exception exception)
            {
                // Logs the ID being resolved; parentCT keeps whatever it held when the failure
                // happened.
                ErrorLogger.DiagnosticsC().WriteError(Guid.Empty, "SPContentTypeRestore", "GetParentContentTypeAsync", ctId, exception.Message);
            }
            return parentCT;
        }
    }
}
