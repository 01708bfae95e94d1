using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using Core.Restore;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Social;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using Pelvera.SharePoint.Core;
namespace ContentTypeRestore
{
    internal sealed partial class ListItemRestore : SPItemRestore
    {
        /// <summary>
        /// Builds a restorer for one archived item. relativeUrl is a folder path below the target
        /// list; when it is null or empty the item goes to the list root, as the folder URL built
        /// in CheckListItemExistsAsync and RestoreListItemAsync shows.
        /// </summary>
        public ListItemRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, string relativeUrl) : base(client, targetList)
        {
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }

        /// <summary>
        /// Same as the first constructor, but it also passes the list-level restore. That object
        /// supplies MappedFields, which RestoreListItemAsync checks for skipped and remapped
        /// columns. It also supplies FieldValues, which the newsfeed path uses to link archived
        /// root post IDs to the thread IDs created for them.
        /// </summary>
        public ListItemRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, SPListRestore restoreList, string relativeUrl) : base(client, targetList, restoreList)
        {
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }

        internal override async Task RestoreItemCoreAsync()
        {
            // The base template alone decides the route. MicroFeed lists bypass BeginRestoreAsync
            // entirely, so no existing-item check or deletion happens for newsfeed posts.
            SPListTemplateType baseTemplate = await this.TargetList.BaseTemplate;
            // FieldNameMap is loaded here so the status messages below can show the archived
            // Title. Both routes index Title directly, so the property map must contain that key.
            this.FieldNameMap = await this.FileInfoCache.Properties;
            if (baseTemplate == SPListTemplateType.MicroFeed)
            {
                this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FieldNameMap["Title"] + "'...";
                await this.RestoreNewsfeedAsync();
                // Attachments are uploaded only if RestoreNewsfeedAsync stored the new item's ID
                // in attachmentItemId. While it is still -1, each RestoreAttachmentAsync call
                // returns at once.
                await this.PrepareAttachmentsAsync(this.FileInfoCache);
            }
            else if (await this.BeginRestoreAsync())
            {
                // versionRestored records whether the item exists yet. It starts false, so only
                // the first restore call creates the item and every later call adds a version to
                // it.
                bool versionRestored = false;
                if (this.FileInfoCache.FileVersions.Count > 0)
                {
                    foreach (FileSystemInfoVersion version in this.FileInfoCache.FileVersions)
                    {
                        this.Client.Handler.RestoreStats.StatusMessage = string.Concat(new string[]
                        {
                            "Restoring '",
                            this.FieldNameMap["Title"],
                            "' v",
                            version.VersionLabel,
                            " item..."
                        });
                        // The first archived version creates the item through
                        // RestoreListItemAsync; each later version goes to
                        // RestoreFileVersionAsync. Versions are taken in the order the
                        // FileVersions collection yields them.
                        if (!versionRestored)
                        {
                            await this.RestoreListItemAsync(version.File);
                        }
                        else
                        {
                            await this.RestoreFileVersionAsync(version.File);
                        }
                        versionRestored = true;
                    }
                }
                this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FieldNameMap["Title"] + "' item...";
                // With no archived versions, the current file creates the item itself. With
                // versions, the current file is restored as one more version on top of them.
                // Example: versions 1.0 and 2.0 plus the current file give one
                // RestoreListItemAsync call for 1.0 and two RestoreFileVersionAsync calls, one for
                // 2.0 and one for the current file.
                if (!versionRestored)
                {
                    await this.RestoreListItemAsync(this.FileInfoCache);
                }
                else
                {
                    await this.RestoreFileVersionAsync(this.FileInfoCache);
                }
                this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FieldNameMap["Title"] + "' item permissions...";
                // Permissions are restored last, once every version of the item has been written.
                await this.RestoreItemPermissionsAsync(this.FileInfoCache);
            }
        }

        private async Task<bool> BeginRestoreAsync()
        {
            try
            {
                // URL and date field names must be collected before any values are written. The
                // field loops route keys by PendingFieldNames and FieldDateKinds, and a name
                // missing from them falls through to the plain text write.
                await this.PrepareMetadataAsync();
                // A false result means a matching item existed and could not be deleted. That item
                // was already marked Ignored, and RestoreItemCoreAsync then skips every version of
                // it.
                if (!await this.CheckListItemExistsAsync())
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "BeginRestoreAsync", new string[]
                {
                    ex.Message
                });
            }
            // Any logged exception is not consulted. This method returns true unless an existing
            // item could not be deleted, so restore proceeds.
            return true;
        }

        private async Task<bool> CheckListItemExistsAsync()
        {
            try
            {
                // Folder URL example: a list URL ending in "Tasks/" with RestoreUrl "Folder/"
                // becomes ".../Tasks/Folder". Both parts lose their trailing slashes and are
                // joined by a single '/'. With no RestoreUrl the result is the list URL without
                // its trailing slash.
                string folderUrl = await this.TargetList.ServerRelativeUrl;
                if (string.IsNullOrEmpty(this.RestoreUrl))
                {
                    folderUrl = folderUrl.TrimEnd(new char[]
                    {
                        '/'
                    });
                }
                else
                {
                    folderUrl = string.Concat(new string[]
                    {
                        folderUrl.TrimEnd(new char[]
                        {
                            '/'
                        }),
                        "/",
                        this.RestoreUrl.TrimEnd(new char[]
                        {
                            '/'
                        })
                    });
                }
                // The check uses the archived ID from FieldNameMap. RemoveReadOnlyProperties later
                // drops ID from the map, so this check has to run before RestoreListItemAsync
                // prepares the fields.
                if (await this.FileExistsAsync(folderUrl, this.FieldNameMap["ID"]))
                {
                    // A matching item is deleted so the restore recreates it instead of adding a
                    // duplicate. If the deletion fails, the item is recorded as Ignored under this
                    // folder URL and the restore is skipped.
                    if (!await this.DeleteFileAsync(this.TargetList.ID, this.FieldNameMap["ID"]))
                    {
                        this.UpdateRestoreStatusAsync(this.FileInfoCache, RestoreStatus.Ignored, RestoreItemType.ListItem, folderUrl);
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from the lookup or the deletion are logged and treated like "no existing
                // item", so the method still returns true and the restore goes ahead.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "CheckListItemExistsAsync", new string[]
                {
                    ex.Message
                });
            }
            return true;
        }

        /// <summary>
        /// Creates the list item from one archived property map and writes its fields. The steps
        /// are: read the list settings, build the folder URL, add the item or create a discussion
        /// or reply, map each archived key to a target field, stamp author and times, save, write
        /// the settings back, keep the new ID for attachments, then upload attachments. Server, web
        /// and other errors are each logged, the settings are written back if they had been read,
        /// and the item's status becomes Done or Failed.
        /// </summary>
        private async Task RestoreListItemAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    List list = null;
                    bool forceCheckout = false;
                    bool success = true;
                    bool enableVersioning = false;
                    bool enableMinorVersions = false;
                    bool enableModeration = false;
                    bool isDiscussion = false;
                    ListItemCreationInformation creationInformation = new ListItemCreationInformation();
                    ListItem listItem = null;
                    string folderUrl = string.Empty;
                    bool isReply = false;
                    // settingsRead guards the catch handlers. The list settings are written back
                    // only after the four original values have actually been loaded. This keeps a
                    // failure during the first query from writing the false defaults above onto
                    // the list.
                    bool settingsRead = false;
                    // The containing list's metadata settings are passed to
                    // StampAuthorAndTimesAsync. There, its server protocol name decides which keys
                    // supply Author and Editor.
                    ListMetadataSettings listMetadata = fileSystemInfoCache.ContainingList.ListMetadata;
                    try
                    {
                        // The list is fetched by title on a fresh site context. The first query
                        // loads it, so that its versioning, moderation and checkout settings can
                        // be saved before anything changes them.
                        list = clientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                        clientContext.Load(list);
                        await clientContext.ExecuteQueryAsync();
                        forceCheckout = list.ForceCheckout;
                        enableVersioning = list.EnableVersioning;
                        enableMinorVersions = list.EnableMinorVersions;
                        enableModeration = list.EnableModeration;
                        settingsRead = true;
                        // FieldNameMap is reloaded from the cache being restored, which may be an
                        // archived version rather than the item itself. The values written below
                        // therefore belong to that version.
                        this.FieldNameMap = await fileSystemInfoCache.Properties;
                        folderUrl = await this.TargetList.ServerRelativeUrl;
                        if (string.IsNullOrEmpty(this.RestoreUrl))
                        {
                            folderUrl = folderUrl.TrimEnd(new char[]
                            {
                                '/'
                            });
                        }
                        else
                        {
                            folderUrl = string.Concat(new string[]
                            {
                                folderUrl.TrimEnd(new char[]
                                {
                                    '/'
                                }),
                                "/",
                                this.RestoreUrl.TrimEnd(new char[]
                                {
                                    '/'
                                })
                            });
                        }
                        // Keys the server maintains itself, including ID, are removed before the
                        // field loop, so the loop never tries to write them.
                        this.RemoveReadOnlyProperties();
                        string title = this.FieldNameMap["Title"];
                        // The archived Title becomes the leaf name, and the item is placed in the
                        // folder URL built above. AddItem only queues the creation; nothing
                        // reaches the server until the next ExecuteQueryAsync.
                        creationInformation.LeafName = title;
                        creationInformation.FolderUrl = folderUrl;
                        listItem = list.AddItem(creationInformation);
                        SPListTemplateType listBaseTemplate = await this.TargetList.BaseTemplate;
                        // In a discussion board, an item with an empty Title is treated as a
                        // reply, and one with a Title starts a new discussion. Outside discussion
                        // boards, Title has no effect on the route.
                        isDiscussion = (listBaseTemplate == SPListTemplateType.DiscussionForum);
                        if (string.IsNullOrEmpty(title) && isDiscussion)
                        {
                            isReply = true;
                        }
                        if (isDiscussion)
                        {
                            try
                            {
                                // The item URL length is measured as the list's absolute URL,
                                // without its trailing slash, plus '/' plus the cache name. The
                                // 256 limit applies to that whole string.
                                string itemUrl = string.Concat(new string[]
                                {
                                    (await this.TargetList.AbsoluteUrl).TrimEnd(new char[]
                                    {
                                        '/'
                                    }),
                                    "/",
                                    fileSystemInfoCache.Name
                                });
                                if (itemUrl.Length > 256)
                                {
                                    int nameLength = fileSystemInfoCache.Name.Length;
                                    int excess = itemUrl.Length - 256;
                                    // Example: a 250-character list URL plus '/' and a
                                    // 10-character name gives 261, an excess of 5, so the name is
                                    // cut to its first 5 characters. The shortened name is stored
                                    // back on the cache object. If the excess is larger than the
                                    // name, Substring throws, and the catch below logs it and
                                    // keeps the plain item added above.
                                    if (fileSystemInfoCache.Name.Length > nameLength - excess)
                                    {
                                        fileSystemInfoCache.Name = fileSystemInfoCache.Name.Substring(0, nameLength - excess);
                                    }
                                }
                                if (isReply)
                                {
                                    // ParentItemID is used exactly as archived, as an item ID in
                                    // the target list. The parent is loaded in its own query
                                    // before the reply is created under it.
                                    string parentItemId = this.FieldNameMap["ParentItemID"];
                                    ListItem parentItem = list.GetItemById(parentItemId);
                                    clientContext.Load(parentItem);
                                    await clientContext.ExecuteQueryAsync();
                                    listItem = Microsoft.SharePoint.Client.Utilities.Utility.CreateNewDiscussionReply(clientContext, parentItem);
                                }
                                else
                                {
                                    // A new discussion is created with the (possibly shortened)
                                    // cache name. It replaces the item queued by AddItem as the
                                    // object whose fields are written below.
                                    listItem = Microsoft.SharePoint.Client.Utilities.Utility.CreateNewDiscussion(clientContext, list, fileSystemInfoCache.Name);
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreListItemAsync", new string[]
                                {
                                    "DiscussionItem",
                                    ex.Message
                                });
                            }
                            // When the parent web context's Version value is above 2, versioning
                            // is turned off and the new item is saved in the same query. The saved
                            // EnableVersioning value is put back after the final save, or in the
                            // catch handlers.
                            if ((int)this.TargetList.ParentWeb.Context.Version > 2)
                            {
                                list.EnableVersioning = false;
                                list.Update();
                                listItem.Update();
                                clientContext.Load(listItem);
                                await clientContext.ExecuteQueryAsync();
                            }
                        }
                        // The target list's field definitions are used to match each archived key
                        // to a field and to pick the branch that writes it.
                        IList<SPFieldCache> fields = await this.TargetList.Fields;
                        if (this.FieldNameMap.Count > 0)
                        {
                            // ContentTypeId is set whenever the map has any keys, so it must be
                            // present in any non-empty map.
                            listItem["ContentTypeId"] = this.FieldNameMap["ContentTypeId"];
                        }
                        if (listItem != null)
                        {
                            // Each archived key is written by the first rule below that applies;
                            // every rule ends with continue. The order of the rules therefore
                            // decides which branch handles a key that fits several of them.
                            foreach (string key in this.FieldNameMap.Keys)
                            {
                                try
                                {
                                    if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        continue;
                                    }
                                    // A key matches only a visible, writable target field: first
                                    // by display name, then by internal name. Hidden and read-only
                                    // fields never match. Their keys can still be written by the
                                    // mapping and Events rules below; otherwise they are skipped.
                                    SPFieldCache field = fields.FirstOrDefault((SPFieldCache d) => string.Equals(d.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField);
                                    if (field == null)
                                    {
                                        field = fields.FirstOrDefault((SPFieldCache d) => string.Equals(d.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField);
                                    }
                                    if (this.RestoreList != null)
                                    {
                                        MappedFieldCache mappedFieldCache = this.RestoreList.MappedFields.FirstOrDefault((MappedFieldCache d) => string.Equals(d.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        // A key whose field mapping has ActionResult -1 is
                                        // skipped, even if a target field matched it.
                                        if (mappedFieldCache != null && mappedFieldCache.ActionResult == -1)
                                        {
                                            continue;
                                        }
                                    }
                                    if (field == null && this.RestoreList != null)
                                    {
                                        // A key with no matching field but a mapping is written to
                                        // the mapped field's internal name. An empty value is left
                                        // unwritten, and either way the key is finished. Only a
                                        // throwing write falls through, and with field still null
                                        // it then stops at the null check below, unless it is an
                                        // Events date.
                                        MappedFieldCache mappedFieldCache2 = this.RestoreList.MappedFields.FirstOrDefault((MappedFieldCache d) => string.Equals(d.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));
                                        if (mappedFieldCache2 != null)
                                        {
                                            try
                                            {
                                                string mappedValue = this.FieldNameMap[key];
                                                if (!string.IsNullOrEmpty(mappedValue))
                                                {
                                                    listItem[mappedFieldCache2.SPFieldCache.InternalName] = mappedValue;
                                                }
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                                {
                                                    "BDCField",
                                                    ex.Message
                                                });
                                            }
                                        }
                                    }
                                    // In Events lists, EventDate and EndDate are written as raw
                                    // text before the field null check, so they are set even when
                                    // no visible, writable field matched. If the write throws, the
                                    // key falls through to the later rules.
                                    if ((string.Equals(key, "EventDate", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "EndDate", StringComparison.InvariantCultureIgnoreCase)) && listBaseTemplate == SPListTemplateType.Events)
                                    {
                                        try
                                        {
                                            listItem[key] = this.FieldNameMap[key];
                                            continue;
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                            {
                                                "BDCField",
                                                ex.Message
                                            });
                                        }
                                    }
                                    if (field == null)
                                    {
                                        continue;
                                    }
                                    // An empty archived value clears the field only when the field
                                    // is optional, visible, not a moderation field and not a date
                                    // field. In every other case the new item keeps its default
                                    // value.
                                    if (string.IsNullOrEmpty(this.FieldNameMap[key]))
                                    {
                                        if (!field.Required && !field.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase) && !this.FieldDateKinds.ContainsKey(key))
                                        {
                                            listItem[key] = string.Empty;
                                        }
                                        continue;
                                    }
                                    // Moderation status and comments are never written here, even
                                    // when they have values.
                                    if (string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        continue;
                                    }
                                    if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        // ListGuid and WebGuid are set on this instance, which is
                                        // passed to DocumentIdRestorer, before the document ID
                                        // value is produced. An empty result leaves the field
                                        // unwritten.
                                        this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                        this.WebGuid = this.Client.Context.Site.ID;
                                        string documentId = new DocumentIdRestorer(this, key, fileSystemInfoCache.IsLatestVersion).GetMetadata;
                                        if (!string.IsNullOrEmpty(documentId))
                                        {
                                            listItem[key] = documentId;
                                        }
                                        continue;
                                    }
                                    // Managed keywords are written twice: as a MetaInfo string
                                    // built from the labels in the value, and as the raw value
                                    // under the key itself.
                                    if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        string keywordValue = this.FieldNameMap[key];
                                        string keywords = string.Empty;
                                        List<string> terms = new List<string>();
                                        StringBuilder term = new StringBuilder();
                                        bool inTerm = false;
                                        // Trace for "-1;#Alpha|g1;#-1;#Beta|g2". Text before the
                                        // first '#' is ignored, and '#' starts a term. A term
                                        // reading "-1" when ';' arrives is discarded. '|' closes a
                                        // term and keeps it once. The ids after '|' are skipped.
                                        // The result is Alpha and Beta. The loop stops before the
                                        // final character, so a term has to be closed by '|' to be
                                        // kept.
                                        for (int i = 0; i < keywordValue.Length - 1; i++)
                                        {
                                            char ch = keywordValue[i];
                                            if (ch == '#')
                                            {
                                                inTerm = true;
                                            }
                                            else if (ch == ';')
                                            {
                                                if (string.Equals(term.ToString(), "-1"))
                                                {
                                                    term.Clear();
                                                    inTerm = false;
                                                }
                                            }
                                            else if (ch == '|')
                                            {
                                                inTerm = false;
                                                if (!terms.Contains(term.ToString()))
                                                {
                                                    terms.Add(term.ToString());
                                                }
                                                term.Clear();
                                            }
                                            else if (inTerm)
                                            {
                                                term.Append(ch);
                                            }
                                        }
                                        foreach (string termText in terms)
                                        {
                                            if (string.IsNullOrEmpty(keywords))
                                            {
                                                keywords = termText;
                                            }
                                            else
                                            {
                                                keywords = string.Concat(new string[]
                                                {
                                                    keywords,
                                                    ";",
                                                    termText
                                                });
                                            }
                                        }
                                        // The kept labels are joined with ';' after the
                                        // "Keywords:SW|" prefix. The example above gives
                                        // "Keywords:SW|Alpha;Beta".
                                        string metaInfo = "Keywords:SW|" + keywords;
                                        try
                                        {
                                            listItem["MetaInfo"] = metaInfo;
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                            {
                                                "MetaInfo",
                                                ex.Message
                                            });
                                            // On failure the value is retried once after
                                            // ReplaceInvalidChar. That method changes it only when
                                            // the error message mentions an invalid character, and
                                            // an exception from this retry is caught by the
                                            // per-key handler.
                                            metaInfo = this.ReplaceInvalidChar(metaInfo, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                            listItem["MetaInfo"] = metaInfo;
                                        }
                                        try
                                        {
                                            // The raw keyword value is also written to the key's
                                            // own field, with the same single retry through
                                            // ReplaceInvalidChar.
                                            listItem[key] = this.FieldNameMap[key];
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                            {
                                                "MetaInfo1",
                                                ex.Message
                                            });
                                            string originalValue = this.FieldNameMap[key];
                                            string cleanedValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry2");
                                            listItem[key] = cleanedValue;
                                        }
                                        continue;
                                    }
                                    // A date key is parsed with the target web's locale. The
                                    // result keeps the parsed clock time; only its Kind changes:
                                    // Utc for Created, Modified and DiscussionLastUpdated, and
                                    // Local for every other date. No time zone conversion happens
                                    // here.
                                    if (this.FieldDateKinds.ContainsKey(key))
                                    {
                                        CultureInfo culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                        DateTime dateValue = DateTime.Now;
                                        DateTime.TryParse(this.FieldNameMap[key], culture, DateTimeStyles.None, out dateValue);
                                        if (string.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            dateValue = new DateTime(dateValue.Ticks, DateTimeKind.Utc);
                                        }
                                        else
                                        {
                                            dateValue = new DateTime(dateValue.Ticks, DateTimeKind.Local);
                                        }
                                        listItem[key] = dateValue;
                                        continue;
                                    }
                                    // URL fields accept three shapes. In url#"Desc", the text is
                                    // split at #" and the closing quote is dropped. In "url,
                                    // desc", there is exactly one comma. Anything else is written
                                    // as raw text. Example: "x, Docs" gives Url "x" and
                                    // Description "Docs", while a value with two commas is written
                                    // unchanged.
                                    if (this.PendingFieldNames.Contains(key))
                                    {
                                        try
                                        {
                                            FieldUrlValue fieldUrlValue = new FieldUrlValue();
                                            string urlValue = this.FieldNameMap[key];
                                            string url = urlValue;
                                            string description = urlValue;
                                            int hashIndex = urlValue.IndexOf("#\"");
                                            if (hashIndex != -1 && hashIndex <= urlValue.Length)
                                            {
                                                url = urlValue.Substring(0, hashIndex);
                                                description = urlValue.Substring(hashIndex + 2).Trim();
                                                // The description is taken after the two-character
                                                // #" separator and trimmed, and its last character
                                                // is removed. Example: ...#"Docs" gives Docs.
                                                description = description.Substring(0, description.Length - 1);
                                                fieldUrlValue.Url = url;
                                                fieldUrlValue.Description = description;
                                                listItem[key] = fieldUrlValue;
                                            }
                                            else if (urlValue.IndexOf(",") != -1 && urlValue.Split(new char[]
                                            {
                                                ','
                                            }).Length == 2)
                                            {
                                                try
                                                {
                                                    url = urlValue.Split(new char[]
                                                    {
                                                        ','
                                                    })[0];
                                                    description = urlValue.Split(new char[]
                                                    {
                                                        ','
                                                    })[1].Trim();
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                                    {
                                                        "URLField",
                                                        field.InternalName,
                                                        ex.Message
                                                    });
                                                }
                                                fieldUrlValue.Url = url;
                                                fieldUrlValue.Description = description;
                                                listItem[key] = fieldUrlValue;
                                            }
                                            else
                                            {
                                                listItem[key] = this.FieldNameMap[key];
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                            {
                                                "URLField1",
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    // Person fields are resolved by RestoreFieldValueResolver,
                                    // which receives the key, the field, this instance and whether
                                    // this is the latest version. ListGuid and WebGuid are set on
                                    // this instance first. A failure leaves the field unwritten
                                    // and is logged.
                                    if (field.FieldType == "UserMulti" || field.FieldType == "User")
                                    {
                                        try
                                        {
                                            this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                            this.WebGuid = this.Client.Context.Site.ID;
                                            RestoreFieldValueResolver resolver = new RestoreFieldValueResolver(key, field, this, fileSystemInfoCache.IsLatestVersion);
                                            listItem[key] = await resolver.Metadata;
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                            {
                                                "Field",
                                                "Lookup Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    // Lookup fields are resolved the same way, through
                                    // SPLookupLiteral with the same inputs.
                                    if (field.FieldType == "Lookup" || field.FieldType == "LookupMulti" || field.FieldType == "LookupWithPicker")
                                    {
                                        try
                                        {
                                            this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                            this.WebGuid = this.Client.Context.Site.ID;
                                            listItem[key] = await new SPLookupLiteral(key, this, field, fileSystemInfoCache.IsLatestVersion).Metadata;
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                            {
                                                "Field",
                                                "Lookup Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    // Taxonomy field values are written unchanged. A failure here
                                    // is logged without any retry.
                                    if (field.FieldType == "TaxonomyFieldType" || field.FieldType == "TaxonomyFieldTypeMulti")
                                    {
                                        try
                                        {
                                            listItem[key] = this.FieldNameMap[key];
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                            {
                                                "Field",
                                                "Taxonomy Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    // Every other field gets the archived text. If the write
                                    // throws, it is retried once with the value passed through
                                    // ReplaceInvalidChar.
                                    try
                                    {
                                        listItem[key] = this.FieldNameMap[key];
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                        {
                                            "Field",
                                            field.FieldType,
                                            field.InternalName,
                                            ex.Message
                                        });
                                        string originalValue = this.FieldNameMap[key];
                                        string cleanedValue = this.ReplaceInvalidChar(originalValue, key, ex.Message, "UpdateFileMetadata-Retry3");
                                        listItem[key] = cleanedValue;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failure on one key is logged and the loop moves on to the
                                    // next key, so one bad column does not stop the item from
                                    // being saved.
                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileAsync", new string[]
                                    {
                                        "UpdateMetdata-Inner",
                                        ex.Message
                                    });
                                }
                            }
                            // Author, editor, created and modified are stamped after the loop.
                            // They therefore overwrite anything the loop wrote under those keys.
                            await this.StampAuthorAndTimesAsync(listItem, fileSystemInfoCache, listMetadata);
                        }
                        // This query sends everything queued so far: the item creation, all field
                        // writes and the stamped values.
                        listItem.Update();
                        clientContext.Load(listItem);
                        await clientContext.ExecuteQueryAsync();
                        // The four list settings saved at the start are written back in their own
                        // query once the item is saved.
                        list.EnableModeration = enableModeration;
                        list.EnableVersioning = enableVersioning;
                        list.EnableMinorVersions = enableMinorVersions;
                        list.ForceCheckout = forceCheckout;
                        list.Update();
                        await clientContext.ExecuteQueryAsync();
                        // SyncState receives the new item's server ID once the saved item has an
                        // ID.
                        if (listItem != null && listItem["ID"] != null)
                        {
                            this.SyncState = listItem.Id;
                        }
                        // The Attachments key must exist whenever the map is non-empty. When its
                        // value is "True", the new item's ID is stored in attachmentItemId, which
                        // lets the attachment uploads below run.
                        if (this.FieldNameMap.Count > 0 && string.Equals(this.FieldNameMap["Attachments"], "True", StringComparison.InvariantCultureIgnoreCase))
                        {
                            int.TryParse(listItem["ID"].ToString(), out this.attachmentItemId);
                        }
                        // Attachments are uploaded only after the item exists. Every upload
                        // targets the item stored in attachmentItemId.
                        await this.PrepareAttachmentsAsync(fileSystemInfoCache);
                    }
                    catch (ServerException ex)
                    {
                        success = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreListItemAsync", new string[]
                        {
                            "ServerException",
                            fileSystemInfoCache.FullName,
                            ex.Message
                        });
                        // The settings are written back only if they had been read, using the same
                        // saved values as the success path.
                        if (settingsRead)
                        {
                            list.ForceCheckout = forceCheckout;
                            list.EnableModeration = enableModeration;
                            list.EnableVersioning = enableVersioning;
                            list.EnableMinorVersions = enableMinorVersions;
                            list.Update();
                            await clientContext.ExecuteQueryAsync();
                        }
                    }
                    catch (WebException ex)
                    {
                        success = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreListItemAsync", new string[]
                        {
                            "WebException",
                            fileSystemInfoCache.FullName,
                            ex.Message
                        });
                        if (settingsRead)
                        {
                            list.ForceCheckout = forceCheckout;
                            list.EnableModeration = enableModeration;
                            list.EnableVersioning = enableVersioning;
                            list.EnableMinorVersions = enableMinorVersions;
                            list.Update();
                            await clientContext.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreListItemAsync", new string[]
                        {
                            "UpdateMetdata",
                            ex.Message
                        });
                        if (settingsRead)
                        {
                            list.EnableModeration = enableModeration;
                            list.EnableVersioning = enableVersioning;
                            list.EnableMinorVersions = enableMinorVersions;
                            list.ForceCheckout = forceCheckout;
                            list.Update();
                            await clientContext.ExecuteQueryAsync();
                        }
                        success = false;
                    }
                    // The status is recorded against this restorer's own cache, even when a
                    // version cache was restored. It uses the folder URL built above, which is
                    // still empty if the failure came before it was built.
                    this.UpdateRestoreStatusAsync(this.FileInfoCache, success ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.ListItem, folderUrl);
                }
            }
            catch (Exception ex)
            {
                // Failures outside the inner handlers, such as creating the client context, are
                // only logged, and no restore status is recorded for them.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreListItemAsync", new string[]
                {
                    "Context-Error",
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Stamps the item with the archived author, editor, created and modified values of the
        /// version being restored; the first version (RestoreListItemAsync) and each later one
        /// (RestoreFileVersionAsync) call it before saving.
        /// </summary>
        private async Task StampAuthorAndTimesAsync(ListItem listItem, FileSystemInfoCache fileSystemInfoCache, ListMetadataSettings listMetadata)
        {
            try
            {
                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                this.WebGuid = this.Client.Context.Site.ID;
                // For the latest version of a list whose protocol name is not "Soap", users are
                // taken from AuthorId and EditorId. For older versions and Soap lists, they come
                // from Author and Editor.
                if (fileSystemInfoCache.IsLatestVersion && listMetadata.ServerProtocolName != "Soap")
                {
                    listItem["Author"] = await new RestoreFieldValueResolver("AuthorId", this).UserId;
                    listItem["Editor"] = await new RestoreFieldValueResolver("EditorId", this).UserId;
                }
                else
                {
                    listItem["Author"] = await new RestoreFieldValueResolver("Author", this).UserId;
                    listItem["Editor"] = await new RestoreFieldValueResolver("Editor", this).UserId;
                }
                CultureInfo culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                DateTime modified = DateTime.Now;
                DateTime created = DateTime.Now;
                // The raw Created and Modified text is kept in fields, so RestoreAttachmentAsync
                // can later reapply the same times to the item after uploading attachments.
                this.modifiedValue = this.FieldNameMap["Modified"];
                this.createdValue = this.FieldNameMap["Created"];
                // Lookup-style values carry a prefix. For "7;#T", splitting on '#' gives "7;" and
                // "T", and "T" is parsed. A value without ";#" is parsed as it stands.
                if (this.modifiedValue.Contains(";#"))
                {
                    string[] modifiedParts = this.modifiedValue.Split(new char[]
                    {
                        '#'
                    });
                    this.modifiedValue = modifiedParts[1];
                }
                if (this.createdValue.Contains(";#"))
                {
                    string[] createdParts = this.createdValue.Split(new char[]
                    {
                        '#'
                    });
                    this.createdValue = createdParts[1];
                }
                // ToLocalTime treats a parsed value of Unspecified kind as UTC and converts it to
                // this machine's local time before it is written.
                DateTime.TryParse(this.modifiedValue, culture, DateTimeStyles.None, out modified);
                listItem["Modified"] = modified.ToLocalTime();
                DateTime.TryParse(this.createdValue, culture, DateTimeStyles.None, out created);
                listItem["Created"] = created.ToLocalTime();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFile2010Async", new string[]
                {
                    "Modified values",
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Uploads one attachment file to the item recorded in attachmentItemId. Versioning is
        /// turned off for the upload and attachments are enabled if they are off. Afterwards the
        /// saved created and modified times are reapplied and versioning is restored. Each call
        /// writes a log entry marked Done or Failed, and a successful upload also adds to the
        /// attachment count and size statistics.
        /// </summary>
        private async Task RestoreAttachmentAsync(string sourcePath)
        {
            try
            {
                // -1 means no item with attachments was saved, so the method returns without
                // logging.
                if (this.attachmentItemId == -1)
                {
                    return;
                }
                bool success = true;
                FileSystemInfoCache attachmentFile = this.Traverser.CreateFileCache(sourcePath);
                bool versioningEnabled = false;
                bool versioningRead = false;
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    try
                    {
                        string fileName = Path.GetFileName(sourcePath);
                        this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + fileName + "' attachment...";
                        List list = clientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                        clientContext.Load(list);
                        await clientContext.ExecuteQueryAsync();
                        // The list's original versioning flag is saved before it is changed.
                        // versioningRead tells the catch handler whether there is a real value to
                        // put back.
                        versioningEnabled = list.EnableVersioning;
                        versioningRead = true;
                        // This change is only queued. It reaches the server with the next
                        // ExecuteQueryAsync, either the one that enables attachments or the one
                        // that adds the file.
                        list.EnableVersioning = false;
                        list.Update();
                        if (!list.EnableAttachments)
                        {
                            list.EnableAttachments = true;
                            list.Update();
                            clientContext.Load(list);
                            await clientContext.ExecuteQueryAsync();
                        }
                        // Every attachment of an item goes to the same item, the one whose ID
                        // RestoreListItemAsync or RestoreNewsfeedAsync stored.
                        ListItem item = list.GetItemById(this.attachmentItemId);
                        DateTime modified = DateTime.Now;
                        DateTime created = DateTime.Now;
                        CultureInfo culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                        using FileStream fileStream = attachmentFile.OpenRead();
                        AttachmentCreationInformation newAttachment = new AttachmentCreationInformation();
                        newAttachment.ContentStream = fileStream;
                        newAttachment.FileName = fileName;
                        item.AttachmentFiles.Add(newAttachment);
                        clientContext.Load(item);
                        await clientContext.ExecuteQueryAsync();
                        // The created and modified text saved by StampAuthorAndTimesAsync is
                        // parsed with the web's locale and written again after the upload,
                        // together with the versioning flag and the list update.
                        DateTime.TryParse(this.modifiedValue, culture, DateTimeStyles.None, out modified);
                        item["Modified"] = modified.ToLocalTime();
                        DateTime.TryParse(this.createdValue, culture, DateTimeStyles.None, out created);
                        item["Created"] = created.ToLocalTime();
                        list.EnableVersioning = versioningEnabled;
                        item.Update();
                        list.Update();
                        clientContext.Load(item);
                        await clientContext.ExecuteQueryAsync();
                    }
                    catch (Exception ex)
                    {
                        success = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreAttchmentAsync - Inner", new string[]
                        {
                            ex.Message
                        });
                        // After a failure, the list is fetched again and its original versioning
                        // flag is restored in a separate query. An error there is logged
                        // separately.
                        if (versioningRead)
                        {
                            try
                            {
                                List restoreTarget = clientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                                restoreTarget.EnableVersioning = versioningEnabled;
                                restoreTarget.Update();
                                await clientContext.ExecuteQueryAsync();
                            }
                            catch (Exception innerEx)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreAttchmentAsync - Versioning", new string[]
                                {
                                    innerEx.Message
                                });
                            }
                        }
                    }
                }
                // A log entry is written for every attempt that got past the -1 check, with Status
                // "Done" or "Failed" and ActionResult 1 or -1.
                RestoreLogEntry logEntry = new RestoreLogEntry
                {
                    Name = this.FileInfoCache.FullName,
                    TargetUrl = this.TargetList.ParentWeb.Url + "/" + this.TargetList.Title,
                    Modified = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                    Size = attachmentFile.Length,
                    UIVersionString = "0",
                    Remarks = (success ? (RestoreItemType.Attachement.ToString() + " restored successfully.") : (RestoreItemType.Attachement.ToString() + " failed to restore.")),
                    ActionResult = (success ? 1 : -1),
                    Status = (success ? "Done" : "Failed")
                };
                await this.Client.WriteItemLogAsync(logEntry);
                if (success)
                {
                    // The shared statistics are updated with Interlocked, so increments from
                    // concurrent callers are not lost.
                    Interlocked.Increment(ref this.Client.Handler.RestoreStats.ListAttachmentFilesRestoredCount);
                    Interlocked.Add(ref this.Client.Handler.RestoreStats.SizeRestoredInKBCount, attachmentFile.Length);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreAttchmentAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Uploads the cache's attachments one at a time, awaiting each. RestoreAttachmentAsync
        /// handles its own errors, so only a failure while reading the attachment list or checking
        /// a path ends this loop; that failure is logged.
        /// </summary>
        private async Task PrepareAttachmentsAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                List<string> attachments = await fileSystemInfoCache.Attachments;
                foreach (string attachmentPath in attachments)
                {
                    this.FileSystemHandler.Exists(attachmentPath);
                    await this.RestoreAttachmentAsync(attachmentPath);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "PrepareAttachmentsAsync", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Reads the whole stream from position 0 into an array of exactly Length bytes. It keeps
        /// calling Read until the count reaches Length. The stream is disposed when the method
        /// returns. A length above int.MaxValue makes Convert.ToInt32 throw.
        /// </summary>
        private byte[] ReadStreamBytes(FileStream stream)
        {
            byte[] result;
            using (stream)
            {
                stream.Position = 0L;
                byte[] array = new byte[stream.Length - 1L + 1L];
                int num = 0;
                while (num < stream.Length)
                {
                    num += stream.Read(array, num, Convert.ToInt32(stream.Length) - num);
                }
                result = array;
            }
            return result;
        }

        /// <summary>
        /// Recreates one newsfeed post or reply through SocialFeedManager. It then loads the list
        /// item that the new post created and writes a fixed set of columns plus author and times.
        /// Root posts record their new thread ID in RestoreList.FieldValues under the archived ID,
        /// so replies restored later can find their thread. A root post therefore has to be
        /// restored before its replies.
        /// </summary>
        private async Task RestoreNewsfeedAsync()
        {
            bool success = true;
            try
            {
                // FieldValues is created on first use. It is shared across all items of the list
                // restore, so every reply can find its root post's thread.
                if (this.RestoreList != null && this.RestoreList.FieldValues == null)
                {
                    this.RestoreList.FieldValues = new Dictionary<string, string>();
                }
                // Directories and items with an empty RootPostID return here without any post,
                // field write or restore status.
                if (this.FileInfoCache.IsDirectory)
                {
                    return;
                }
                Dictionary<string, string> properties = await this.FileInfoCache.Properties;
                if (string.Equals(properties["RootPostID"], "", StringComparison.InvariantCultureIgnoreCase))
                {
                    return;
                }
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    List list = null;
                    ListItem listItem = null;
                    string postId = string.Empty;
                    // A RootPostID of "1" marks a root post; any other non-empty value names the
                    // archived ID of the root that a reply belongs to.
                    if (string.Equals(properties["RootPostID"], "1", StringComparison.InvariantCultureIgnoreCase))
                    {
                        try
                        {
                            postId = await this.CreateNewsFeedAsync(this.FileInfoCache);
                            string[] postIdParts = postId.Split(new char[]
                            {
                                '.'
                            });
                            // The list item ID is taken from the second-to-last dot-separated part
                            // of the new thread ID. Example: "A.B.42.C" gives item 42. An empty ID
                            // makes int.Parse throw, and that is logged as "Post Creation".
                            int itemId = int.Parse(postIdParts[postIdParts.Length - 2]);
                            list = clientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                            clientContext.Load(list);
                            await clientContext.ExecuteQueryAsync();
                            listItem = list.GetItemById(itemId);
                            clientContext.Load(listItem);
                            await clientContext.ExecuteQueryAsync();
                            // Maps the archived ID to the new thread ID. CreateNewsFeedReplyAsync
                            // looks up replies by their RootPostID in this map.
                            this.RestoreList.FieldValues.Add(properties["ID"], postId);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                            {
                                "Post Creation",
                                this.FileInfoCache.FullName,
                                ex.Message
                            });
                        }
                    }
                    else
                    {
                        try
                        {
                            string replyId = await this.CreateNewsFeedReplyAsync(this.FileInfoCache);
                            // The reply's list item is taken to be the item id in the returned
                            // thread id plus one. An empty id, returned when no root post was
                            // recorded, makes the lookup throw, and that is logged as "Reply
                            // Creation".
                            string[] replyIdParts = replyId.Split(new char[]
                            {
                                '.'
                            });
                            int itemId = int.Parse(replyIdParts[replyIdParts.Length - 2]) + 1;
                            list = clientContext.Web.Lists.GetByTitle(this.TargetList.Title);
                            clientContext.Load(list);
                            await clientContext.ExecuteQueryAsync();
                            listItem = list.GetItemById(itemId);
                            clientContext.Load(listItem);
                            await clientContext.ExecuteQueryAsync();
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                            {
                                "Reply Creation",
                                this.FileInfoCache.FullName,
                                ex.Message
                            });
                        }
                    }
                    // The map is reloaded and the read-only keys are removed, exactly as in
                    // RestoreListItemAsync.
                    this.FieldNameMap = await this.FileInfoCache.Properties;
                    IList<SPFieldCache> fields = await this.TargetList.Fields;
                    this.RemoveReadOnlyProperties();
                    if (listItem != null)
                    {
                        if (this.FieldNameMap.Count > 0)
                        {
                            listItem["ContentTypeId"] = this.FieldNameMap["ContentTypeId"];
                        }
                        foreach (string key in this.FieldNameMap.Keys)
                        {
                            try
                            {
                                if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    continue;
                                }
                                SPFieldCache field = fields.FirstOrDefault((SPFieldCache d) => string.Equals(d.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField);
                                if (field == null)
                                {
                                    field = fields.FirstOrDefault((SPFieldCache d) => string.Equals(d.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField);
                                }
                                if (field == null)
                                {
                                    continue;
                                }
                                // Only the listed internal names are written: the social post
                                // columns such as PeopleList, MediaLinkURI, LikedBy, RefRoot,
                                // Content and Title. Every other matched field is skipped.
                                if (!string.Equals(field.InternalName, "PeopleList", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaLinkURI", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "LikedBy", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "LikesCount", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "PeopleCount", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaLinkUISnippet", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "RefRootID", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "PostAuthor", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaLinkType", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaLength", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaWidth", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "MediaHeight", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "RefRoot", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "RefReply", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "eMailSubscribers", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "ContentData", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "SearchContent", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "Content", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(field.InternalName, "Title", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    continue;
                                }
                                if (!string.IsNullOrEmpty(this.FieldNameMap[key]))
                                {
                                    if (string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        continue;
                                    }
                                    if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        string keywordValue = this.FieldNameMap[key];
                                        string keywords = string.Empty;
                                        List<string> terms = new List<string>();
                                        StringBuilder term = new StringBuilder();
                                        bool inTerm = false;
                                        for (int i = 0; i < keywordValue.Length - 1; i++)
                                        {
                                            char ch = keywordValue[i];
                                            if (ch == '#')
                                            {
                                                inTerm = true;
                                            }
                                            else if (ch == ';')
                                            {
                                                if (string.Equals(term.ToString(), "-1"))
                                                {
                                                    term.Clear();
                                                    inTerm = false;
                                                }
                                            }
                                            else if (ch == '|')
                                            {
                                                inTerm = false;
                                                if (!terms.Contains(term.ToString()))
                                                {
                                                    terms.Add(term.ToString());
                                                }
                                                term.Clear();
                                            }
                                            else if (inTerm)
                                            {
                                                term.Append(ch);
                                            }
                                        }
                                        foreach (string termText in terms)
                                        {
                                            if (string.IsNullOrEmpty(keywords))
                                            {
                                                keywords = termText;
                                            }
                                            else
                                            {
                                                keywords = string.Concat(new string[]
                                                {
                                                    keywords,
                                                    ";",
                                                    termText
                                                });
                                            }
                                        }
                                        string metaInfo = "Keywords:SW|" + keywords;
                                        try
                                        {
                                            listItem["MetaInfo"] = metaInfo;
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                            {
                                                "MetaInfo",
                                                ex.Message
                                            });
                                            metaInfo = this.ReplaceInvalidChar(metaInfo, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                            listItem["MetaInfo"] = metaInfo;
                                        }
                                        try
                                        {
                                            listItem[key] = this.FieldNameMap[key];
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                            {
                                                "MetaInfo1",
                                                ex.Message
                                            });
                                            string cleanedValue = this.FieldNameMap[key];
                                            cleanedValue = this.ReplaceInvalidChar(cleanedValue, key, ex.Message, "UpdateFileMetadata-Retry2");
                                            listItem[key] = cleanedValue;
                                        }
                                        continue;
                                    }
                                    if (this.FieldDateKinds.ContainsKey(key))
                                    {
                                        CultureInfo culture = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                        DateTime dateValue = DateTime.Now;
                                        DateTime.TryParse(this.FieldNameMap[key], culture, DateTimeStyles.None, out dateValue);
                                        if (string.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) || string.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            dateValue = new DateTime(dateValue.Ticks, DateTimeKind.Utc);
                                        }
                                        else
                                        {
                                            dateValue = new DateTime(dateValue.Ticks, DateTimeKind.Local);
                                        }
                                        listItem[key] = dateValue;
                                        continue;
                                    }
                                    if (this.PendingFieldNames.Contains(key))
                                    {
                                        try
                                        {
                                            FieldUrlValue fieldUrlValue = new FieldUrlValue();
                                            string urlValue = this.FieldNameMap[key];
                                            string url = urlValue;
                                            string description = urlValue;
                                            // Same URL parsing as in RestoreListItemAsync:
                                            // "url#"Desc"" is split at the two-character separator
                                            // #", so an anchor '#' in the url stays in it, and the
                                            // closing quote is dropped; "url, desc" is split on its
                                            // single comma.
                                            int hashIndex = urlValue.IndexOf("#\"");
                                            if (hashIndex != -1 && hashIndex <= urlValue.Length)
                                            {
                                                url = urlValue.Substring(0, hashIndex);
                                                description = urlValue.Substring(hashIndex + 2).Trim();
                                                description = description.Substring(0, description.Length - 1);
                                                fieldUrlValue.Url = url;
                                                fieldUrlValue.Description = description;
                                                listItem[key] = fieldUrlValue;
                                            }
                                            else if (urlValue.IndexOf(",") != -1 && urlValue.Split(new char[]
                                            {
                                                ','
                                            }).Length == 2)
                                            {
                                                try
                                                {
                                                    url = urlValue.Split(new char[]
                                                    {
                                                        ','
                                                    })[0];
                                                    description = urlValue.Split(new char[]
                                                    {
                                                        ','
                                                    })[1].Trim();
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                                    {
                                                        "URLField",
                                                        field.InternalName,
                                                        ex.Message
                                                    });
                                                }
                                                fieldUrlValue.Url = url;
                                                fieldUrlValue.Description = description;
                                                listItem[key] = fieldUrlValue;
                                            }
                                            else
                                            {
                                                listItem[key] = this.FieldNameMap[key];
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileSP2010Async", new string[]
                                            {
                                                "URLField1",
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    if (field.FieldType == "UserMulti" || field.FieldType == "User")
                                    {
                                        try
                                        {
                                            // For the latest version, a person column takes the
                                            // value of its "Id" companion key. Example: key Editor
                                            // reads EditorId. Older versions write the raw
                                            // archived value.
                                            if (this.FileInfoCache.IsLatestVersion)
                                            {
                                                string idKey = key + "Id";
                                                string userId = this.FieldNameMap[idKey];
                                                listItem[key] = userId;
                                            }
                                            else
                                            {
                                                listItem[key] = this.FieldNameMap[key];
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                            {
                                                "Field",
                                                "Lookup Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    if (field.FieldType == "Lookup" || field.FieldType == "LookupMulti" || field.FieldType == "LookupWithPicker")
                                    {
                                        try
                                        {
                                            // Lookup values are reduced to a number and then
                                            // lowered by one when positive. Example: "5;#Name"
                                            // becomes "5" after splitting on '#' and trimming ';',
                                            // and 4 is written. Text that does not parse gives 0,
                                            // which is written as is.
                                            if (this.FileInfoCache.IsLatestVersion)
                                            {
                                                string idKey = key + "Id";
                                                int lookupId = 0;
                                                int.TryParse(this.FieldNameMap[idKey], out lookupId);
                                                if (lookupId > 0)
                                                {
                                                    lookupId--;
                                                }
                                                listItem[key] = lookupId;
                                            }
                                            else
                                            {
                                                string lookupText = this.FieldNameMap[key].Split(new char[]
                                                {
                                                    '#'
                                                })[0].TrimEnd(new char[]
                                                {
                                                    ';'
                                                });
                                                int lookupId = 0;
                                                int.TryParse(lookupText, out lookupId);
                                                if (lookupId > 0)
                                                {
                                                    lookupId--;
                                                }
                                                listItem[key] = lookupId;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                            {
                                                "Field",
                                                "Lookup Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    if (field.FieldType == "TaxonomyFieldType" || field.FieldType == "TaxonomyFieldTypeMulti")
                                    {
                                        try
                                        {
                                            // Taxonomy columns take the text after the last ":SW|"
                                            // in MetaInfo, with CR-LF pairs removed. Example:
                                            // "...:SW|Alpha;Beta\r\n" gives "Alpha;Beta". Without
                                            // that marker, the raw value is written. A missing
                                            // MetaInfo key throws, and that is logged as "Taxonomy
                                            // Update".
                                            string metaInfoValue = this.FieldNameMap["MetaInfo"];
                                            if (metaInfoValue.Contains(":SW|"))
                                            {
                                                string taxonomyValue = metaInfoValue.Substring(metaInfoValue.LastIndexOf(":SW|"));
                                                taxonomyValue = taxonomyValue.Replace(":SW|", "").Replace("\r\n", "");
                                                listItem[key] = taxonomyValue;
                                                continue;
                                            }
                                            listItem[key] = this.FieldNameMap[key];
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                            {
                                                "Field",
                                                "Taxonomy Update",
                                                field.FieldType,
                                                field.InternalName,
                                                ex.Message
                                            });
                                        }
                                        continue;
                                    }
                                    try
                                    {
                                        listItem[key] = this.FieldNameMap[key];
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                        {
                                            "Field",
                                            field.FieldType,
                                            field.InternalName,
                                            ex.Message
                                        });
                                        string cleanedValue = this.FieldNameMap[key];
                                        cleanedValue = this.ReplaceInvalidChar(cleanedValue, key, ex.Message, "UpdateFileMetadata-Retry3");
                                        listItem[key] = cleanedValue;
                                    }
                                }
                                else if (!field.Required && !field.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) && !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    if (this.FieldDateKinds.ContainsKey(key))
                                    {
                                        listItem[key] = new DateTime(1, 1, 1, 0, 0, 0, DateTimeKind.Unspecified);
                                    }
                                    else
                                    {
                                        listItem[key] = string.Empty;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                                {
                                    "UpdateMetdata-Inner",
                                    ex.Message
                                });
                            }
                        }
                        try
                        {
                            string authorId = string.Empty;
                            string editorId = string.Empty;
                            if (this.FileInfoCache.IsLatestVersion)
                            {
                                // The user ID is the text before the first '#' with trailing ';'
                                // removed. Example: "12;#Name" gives "12". Latest versions read
                                // AuthorId and EditorId; older ones read Author and Editor.
                                authorId = this.FieldNameMap["AuthorId"].Split(new char[]
                                {
                                    '#'
                                })[0].TrimEnd(new char[]
                                {
                                    ';'
                                });
                                listItem["Author"] = authorId;
                                editorId = this.FieldNameMap["EditorId"].Split(new char[]
                                {
                                    '#'
                                })[0].TrimEnd(new char[]
                                {
                                    ';'
                                });
                                listItem["Editor"] = editorId;
                            }
                            else
                            {
                                authorId = this.FieldNameMap["Author"].Split(new char[]
                                {
                                    '#'
                                })[0].TrimEnd(new char[]
                                {
                                    ';'
                                });
                                listItem["Author"] = authorId;
                                editorId = this.FieldNameMap["Editor"].Split(new char[]
                                {
                                    '#'
                                })[0].TrimEnd(new char[]
                                {
                                    ';'
                                });
                                listItem["Editor"] = editorId;
                            }
                            CultureInfo cultureLocalization = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                            DateTime dateValue = DateTime.Now;
                            string modifiedText = this.FieldNameMap["Modified"];
                            string createdText = this.FieldNameMap["Created"];
                            if (modifiedText.Contains(";#"))
                            {
                                modifiedText = modifiedText.Split(new char[]
                                {
                                    '#'
                                })[1];
                            }
                            if (createdText.Contains(";#"))
                            {
                                createdText = createdText.Split(new char[]
                                {
                                    '#'
                                })[1];
                            }
                            // Unlike StampAuthorAndTimesAsync, the parsed times are stored without
                            // ToLocalTime, and they are not saved in createdValue or
                            // modifiedValue.
                            DateTime.TryParse(modifiedText, cultureLocalization, DateTimeStyles.None, out dateValue);
                            listItem["Modified"] = dateValue;
                            DateTime.TryParse(createdText, cultureLocalization, DateTimeStyles.None, out dateValue);
                            listItem["Created"] = dateValue;
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFile2010Async", new string[]
                            {
                                "Modified values",
                                ex.Message
                            });
                        }
                    }
                    // When neither branch produced an item, listItem is still null here and this
                    // call throws. The general catch below then records the post as Failed.
                    listItem.Update();
                    clientContext.Load(listItem);
                    await clientContext.ExecuteQueryAsync();
                    // Here, unlike RestoreListItemAsync, the Attachments key is read even when the
                    // map is empty. When its value is "True", the new item's ID is kept for the
                    // attachment upload in RestoreItemCoreAsync.
                    if (string.Equals(this.FieldNameMap["Attachments"], "True", StringComparison.InvariantCultureIgnoreCase))
                    {
                        int.TryParse(listItem["ID"].ToString(), out this.attachmentItemId);
                    }
                }
            }
            catch (ServerException ex)
            {
                success = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                {
                    "ServerException",
                    this.FileInfoCache.FullName,
                    ex.Message
                });
            }
            catch (WebException ex)
            {
                success = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                {
                    "WebException",
                    this.FileInfoCache.FullName,
                    ex.Message
                });
            }
            catch (Exception ex)
            {
                success = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreNewsfeedAsync", new string[]
                {
                    this.FileInfoCache.FullName,
                    ex.Message
                });
            }
            // The status is recorded under the Newsfeed type with an empty target URL. Any caught
            // exception makes it Failed.
            this.UpdateRestoreStatusAsync(this.FileInfoCache, success ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.Newsfeed, "");
        }

        /// <summary>
        /// Posts a reply into the thread created for the archived root post. It returns the new
        /// thread's ID, or an empty string when no thread was recorded for that root or posting
        /// fails.
        /// </summary>
        private async Task<string> CreateNewsFeedReplyAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                string targetId = "";
                Dictionary<string, string> properties = await fileSystemInfoCache.Properties;
                await this.TargetList.AbsoluteUrl;
                string rootPostId = properties["RootPostID"];
                // A default KeyValuePair has a null key and a null value, which is how a missing
                // root is detected. The root post must have been restored earlier in the same list
                // restore.
                KeyValuePair<string, string> rootPost = this.RestoreList.FieldValues.FirstOrDefault((KeyValuePair<string, string> kp) => string.Equals(kp.Key, rootPostId, StringComparison.InvariantCultureIgnoreCase));
                if (rootPost.Key == null && rootPost.Value == null)
                {
                    return string.Empty;
                }
                targetId = rootPost.Value;
                SocialPostCreationData socialPostCreationData = new SocialPostCreationData();
                SocialDataItem socialDataItem = new SocialDataItem();
                // The post author's account name becomes the single content item of the post.
                socialDataItem.AccountName = properties["PostAuthor"];
                socialPostCreationData.ContentItems = new SocialDataItem[]
                {
                    socialDataItem
                };
                // A reply with no SearchContent text is posted as an image from
                // MediaLinkUISnippet.
                if (string.IsNullOrEmpty(properties["SearchContent"]))
                {
                    SocialAttachment socialAttachment = new SocialAttachment();
                    socialAttachment.AttachmentKind = SocialAttachmentKind.Image;
                    socialAttachment.Uri = properties["MediaLinkUISnippet"];
                    socialPostCreationData.Attachment = socialAttachment;
                }
                else
                {
                    socialPostCreationData.ContentText = properties["SearchContent"];
                }
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    SocialFeedManager socialFeedManager = new SocialFeedManager(clientContext);
                    // Passing the root's thread ID as the target posts the data as a reply in that
                    // thread. The returned ID is read only after the query has run.
                    ClientResult<SocialThread> thread = socialFeedManager.CreatePost(targetId, socialPostCreationData);
                    await clientContext.ExecuteQueryAsync();
                    return thread.Value.Id;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "CreateNewsFeedReplyAsync", new string[]
                {
                    fileSystemInfoCache.FullName,
                    ex.Message
                });
            }
            return string.Empty;
        }

        /// <summary>
        /// Creates a root post on the site feed, with the archived author as its only content item.
        /// SearchContent supplies the text; when it is empty, MediaLinkUISnippet becomes an image
        /// attachment. Returns the new thread's ID, or an empty string on failure.
        /// </summary>
        private async Task<string> CreateNewsFeedAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                Dictionary<string, string> properties = await fileSystemInfoCache.Properties;
                SocialPostCreationData socialPostCreationData = new SocialPostCreationData();
                SocialDataItem socialDataItem = new SocialDataItem();
                socialDataItem.AccountName = properties["PostAuthor"];
                socialPostCreationData.ContentItems = new SocialDataItem[]
                {
                    socialDataItem
                };
                if (properties["SearchContent"] == null || string.IsNullOrEmpty(properties["SearchContent"]))
                {
                    SocialAttachment socialAttachment = new SocialAttachment();
                    socialAttachment.AttachmentKind = SocialAttachmentKind.Image;
                    socialAttachment.Uri = properties["MediaLinkUISnippet"];
                    socialPostCreationData.Attachment = socialAttachment;
                }
                else
                {
                    socialPostCreationData.ContentText = properties["SearchContent"];
                }
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    SocialFeedManager socialFeedManager = new SocialFeedManager(clientContext);
                    // The target is the parent web's newsfeed.aspx URL, so the post goes to that
                    // site's feed and not to a reply thread.
                    ClientResult<SocialThread> thread = socialFeedManager.CreatePost(this.TargetList.ParentWeb.Url + "/newsfeed.aspx", socialPostCreationData);
                    await clientContext.ExecuteQueryAsync();
                    return thread.Value.Id;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "CreateNewsFeedAsync", new string[]
                {
                    fileSystemInfoCache.FullName,
                    ex.Message
                });
            }
            return string.Empty;
        }

        /// <summary>
        /// Deletes one item by list ID and item ID in a fresh context. Returns true only when the
        /// delete query completes; every error is logged and returns false.
        /// </summary>
        private async Task<bool> DeleteFileAsync(Guid listId, string itemId)
        {
            bool deleted = false;
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    ListCollection lists = clientContext.Web.Lists;
                    clientContext.Load(lists);
                    await clientContext.ExecuteQueryAsync();
                    ListItem itemById = lists.GetById(listId).GetItemById(itemId);
                    clientContext.Load(itemById);
                    // Loading and deleting are queued together and sent in one query.
                    itemById.DeleteObject();
                    await clientContext.ExecuteQueryAsync();
                    deleted = true;
                }
            }
            catch (Exception ex)
            {
                deleted = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "DeleteFileAsync", new string[]
                {
                    ex.Message
                });
            }
            return deleted;
        }

        /// <summary>
        /// Fills PendingFieldNames with URL fields and FieldDateKinds with date fields of the
        /// target list. The field loops use these collections to choose the branch for each key.
        /// </summary>
        private async Task PrepareMetadataAsync()
        {
            try
            {
                await this.TargetList.Fields;
                this.SetUrlFields();
                this.SetDateTimeFields();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "PrepareMetadata", new string[]
                {
                    ex.Message
                });
            }
        }

        private async void SetUrlFields()
        {
            try
            {
                IList<SPFieldCache> list = await this.TargetList.Fields;
                foreach (SPFieldCache spFieldCache in list)
                {
                    // Only fields of type URL are recorded, by internal name. A name already
                    // present is not added again, so repeated calls keep each name once.
                    if (spFieldCache.FieldType == "URL" && !this.PendingFieldNames.Contains(spFieldCache.InternalName))
                    {
                        this.PendingFieldNames.Add(spFieldCache.InternalName);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "SetURLFields", new string[]
                {
                    ex.Message
                });
            }
        }

        private async void SetDateTimeFields()
        {
            try
            {
                IList<SPFieldCache> list = await this.TargetList.Fields;
                foreach (SPFieldCache spFieldCache in list)
                {
                    // DateTime fields and the two publishing schedule types are recorded, each
                    // with DateTimeKind.Utc. A name already present is not added again.
                    if (spFieldCache.FieldType == "DateTime" || spFieldCache.FieldType == "PublishingScheduleStartDateFieldType" || spFieldCache.FieldType == "PublishingScheduleEndDateFieldType")
                    {
                        if (!this.FieldDateKinds.ContainsKey(spFieldCache.InternalName))
                        {
                            this.FieldDateKinds.Add(spFieldCache.InternalName, DateTimeKind.Utc);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "SetDateTimeList", new string[]
                {
                    ex.Message
                });
            }
        }

        /// <summary>
        /// Drops keys that the restore must not write back, including ID. Removing a key that is
        /// absent does nothing, so any subset of these keys can be present.
        /// </summary>
        private void RemoveReadOnlyProperties()
        {
            try
            {
                this.FieldNameMap.Remove("FileLeafRef");
                this.FieldNameMap.Remove("FSObjType");
                this.FieldNameMap.Remove("BaseName");
                this.FieldNameMap.Remove("PreviewOnForm");
                this.FieldNameMap.Remove("FileType");
                this.FieldNameMap.Remove("ImageSize");
                this.FieldNameMap.Remove("Merge");
                this.FieldNameMap.Remove("ReLink");
                this.FieldNameMap.Remove("ContentType");
                this.FieldNameMap.Remove("DocIcon");
                this.FieldNameMap.Remove("ID");
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "UpdateMetadata", new string[]
                {
                    ex.Message
                });
            }
        }

        private string ReplaceInvalidChar(string value, string fieldName, string errorMessage, string context)
        {
            try
            {
                if (errorMessage.Contains("invalid character"))
                {
                    try
                    {
                        string invalidChars = new string(value.Where((char ch) => !XmlConvert.IsXmlChar(ch)).ToArray<char>());
                        for (int j = 0; j < invalidChars.Length; j++)
                        {
                            char invalidChar = invalidChars[j];
                            value = value.Replace(invalidChar, ' ');
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "ReplaceInvalidChar - Inner", new string[]
                        {
                            "",
                            ex.Message
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "ReplaceInvalidChar", new string[]
                {
                    ex.Message
                });
            }
            return value;
        }

        /// <summary>
        /// Returns true only when SchemaXml parses and carries a BdcField attribute. A missing
        /// attribute or malformed XML throws inside the try, and the result is false.
        /// </summary>
        private bool IsBdcField(ArchiveFieldCache archiveField)
        {
            try
            {
                string value = XElement.Parse(archiveField.SchemaXml).Attribute("BdcField").Value;
                return true;
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Maps an archived moderation status, either numeric "0" to "4" or a name, to its number.
        /// Rejected and Denied both give 1. Any other text, including null, gives 2, the same as
        /// Pending.
        /// </summary>
        private int GetModerationStatus(string status)
        {
            switch (status)
            {
                case "0":
                    return 0;
                case "1":
                    return 1;
                case "2":
                    return 2;
                case "3":
                    return 3;
                case "4":
                    return 4;
                case "Approved":
                    return 0;
                case "Rejected":
                    return 1;
                case "Denied":
                    return 1;
                case "Pending":
                    return 2;
                case "Draft":
                    return 3;
                case "Scheduled":
                    return 4;
                default:
                    return 2;
            }
        }

        /// <summary>
        /// -1 means there is no item to attach files to. It is set to the saved item's ID only when
        /// the archived Attachments value is "True", and RestoreAttachmentAsync does nothing while
        /// it is -1.
        /// </summary>
        private int attachmentItemId = -1;

        /// <summary>
        /// The archived Created text as saved by StampAuthorAndTimesAsync. RestoreAttachmentAsync
        /// reapplies it after an upload; it stays empty until that method has run.
        /// </summary>
        private string createdValue = string.Empty;

        /// <summary>
        /// The archived Modified text, saved and reused the same way as createdValue.
        /// </summary>
        private string modifiedValue = string.Empty;
    }
}
