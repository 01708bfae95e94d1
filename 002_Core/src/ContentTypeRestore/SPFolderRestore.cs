/*
 * Restores one archived SharePoint folder or document set into a target list through the
 * SharePoint client object model, and can also walk an archived folder tree to start a restore for
 * every entry beneath it. ExecuteFolderAsync is the entry point: it fills the field-type lists,
 * skips the entry when a folder of that name already exists, picks the document-set or folder path
 * from the archived content type id, picks between the two folder methods by server version, and
 * then restores permissions. Each path creates a folder item, copies archived properties onto it
 * key by key with handling per field type, sets author, editor and dates, and saves. The instance
 * state FieldNameMap, PendingFieldNames, FieldDateKinds, ListGuid, WebGuid and SyncState is shared
 * between these steps and the resolvers, which receive this instance. Failures are logged through
 * ErrorLogger and not rethrown, and each path reports Done or Failed through
 * UpdateRestoreStatusAsync.
 */
using Core.Archive;
using Core.FileSystem;
using Core.Restore;
using Core.Restore.Models;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using Pelvera.SharePoint.Core;
using File = Microsoft.SharePoint.Client.File;

namespace ContentTypeRestore
{
    internal sealed partial class SPFolderRestore : SPItemRestore
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public SPFolderRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, string relativeUrl)
            : base(client, targetList)
        {
            // Both constructors keep the archived entry whose properties become the folder's
            // metadata, and the path of its parent relative to the target list root. An empty path
            // puts the new folder directly under the list root, as the URL-building code in the
            // restore methods shows.
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public SPFolderRestore(RestoreClient client, SPListCache targetList, FileSystemInfoCache fileSystemInfoCache, SPListRestore restoreList, string relativeUrl)
            : base(client, targetList, restoreList)
        {
            // This overload also passes restoreList to the base class. The metadata loops read
            // mapped fields and fallback fields from RestoreList, and they only do so when
            // RestoreList is non-null.
            this.FileInfoCache = fileSystemInfoCache;
            this.RestoreUrl = relativeUrl;
        }

        /// <summary>
        /// Override that the base restore pipeline calls. All the work, including the existence
        /// check and the permission restore, happens in ExecuteFolderAsync.
        /// </summary>
        internal async override Task RestoreItemCoreAsync()
        {
            await this.ExecuteFolderAsync();
        }

        /// <summary>
        /// Walks an archived folder tree and restores each sub-folder and file into TargetList, one
        /// after another. It does not restore the folder itself; callers that need the folder first
        /// must run RestoreItemCoreAsync separately.
        /// </summary>
        internal async Task EnumerateFolderAsync(FileSystemInfoCache sourceFolderInfoCache)
        {
            try
            {
                // Replaces the entry given at construction. The traversal callback prefixes every
                // relative address with this entry's Name, so it must be set before traversal
                // starts.
                this.FileInfoCache = sourceFolderInfoCache;
                var folderPath = this.FileInfoCache.FullName;

                // Fills PendingFieldNames with URL fields and FieldDateKinds with date fields of
                // the target list. A failure here is only logged, and traversal still runs.
                await PrepareMetadata();

                //Enumerate files and folders in this folder recursively and start restore task
                await this.Traverser.TraverseAsync(folderPath, FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive, async (sourceInfo, relativeAddress, nameLiteral) =>
                {
                    // Checked for every visited entry. Returning Break stops the whole traversal,
                    // so a stopped job or used-up licence leaves all remaining entries unrestored
                    // rather than only the current one.
                    if (this.Client.Handler.CanProceed == false || this.Client.Handler.HaveLicensedUnits == false)
                        return FileSystemTraversalCallbackResult.Break;
                    // The child's address is made relative to the list root. Example: this folder
                    // is named "Docs" and the traverser reports "Sub/a.txt", so the child receives
                    // "Docs/Sub/a.txt" as its restore URL.
                    relativeAddress = this.FileInfoCache.Name + "/" + relativeAddress;
                    // Directories become Folder restores. Files become File restores when their
                    // containing list is a document library and ListItem restores otherwise. Each
                    // restore is awaited before the callback returns, so entries are processed one
                    // at a time in traversal order.
                    if (sourceInfo.IsDirectory)
                        await SPItemRestore.CreateInstance(Client, sourceInfo, this.TargetList, RestoreSourceType.Folder, null, relativeAddress).RestoreItemCoreAsync();
                    else
                        await SPItemRestore.CreateInstance(Client, sourceInfo, this.TargetList, sourceInfo.ContainingList.BaseType == SPBaseType.DocumentLibrary ? RestoreSourceType.File : RestoreSourceType.ListItem, null, relativeAddress).RestoreItemCoreAsync();
                    return FileSystemTraversalCallbackResult.Continue;
                }, "*.*");
            }
            catch (Exception ex)
            {
                // Any exception that escapes the traversal ends the walk. It is logged with an
                // empty Guid and swallowed, so the caller cannot tell a partial walk from a
                // complete one.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "EnumerateFolderAsync", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Awaits the archived list's template and returns false for the listed base templates,
        /// which include the raw template value 544 compared through an int cast. Every other
        /// template returns true.
        /// </summary>
        private async Task<bool> IsSupportedList(ArchiveListCache archiveList)
        {
            var resultBAseTemplate = await archiveList.SPListTemplate;

            if (resultBAseTemplate.BaseTemplate == SPListTemplateType.GenericList || resultBAseTemplate.BaseTemplate == SPListTemplateType.DiscussionBoard || resultBAseTemplate.BaseTemplate == SPListTemplateType.GenericList ||
                    resultBAseTemplate.BaseTemplate == SPListTemplateType.Events || resultBAseTemplate.BaseTemplate == SPListTemplateType.Announcements || (int)resultBAseTemplate.BaseTemplate == 544 ||
                    resultBAseTemplate.BaseTemplate == SPListTemplateType.Tasks)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Returns true unconditionally; no setting or state is consulted.
        /// </summary>
        private bool IsFolderRestoreAllowed()
        {
            return true;
        }

        /// <summary>
        /// Order matters here. Metadata preparation and the existence check come first, then the
        /// content restore chosen by content type id, and finally permissions. Permissions are
        /// restored even if the content step failed, because the content methods catch their own
        /// errors.
        /// </summary>
        private async Task ExecuteFolderAsync()
        {
            try
            {
                // A true result means a folder with this entry's name already exists under the
                // target path. In that case nothing, including permissions, is restored for this
                // entry. A failed check returns false, so the restore goes ahead.
                if (await this.BeginRestoreAsync())
                    return;

                var properties = await this.FileInfoCache.Properties;
                // The archived content type id decides the path. Ids starting with the given
                // prefix, compared case-insensitively, are treated as document sets. A null id
                // makes StartsWith throw, and the catch below then skips both content and
                // permissions.
                string contentTypeId = properties["ContentTypeId"];

                if (contentTypeId.StartsWith("0x0120D520", StringComparison.InvariantCultureIgnoreCase))
                {
                    // The status message is set before the restore starts, so it describes the
                    // work in progress rather than the result.
                    this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FileInfoCache.ArchiveEntity.Name + "' document set...";
                    await this.RestoreDocumentSetAsync(contentTypeId);
                }
                else
                {
                    this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FileInfoCache.ArchiveEntity.Name + "' folder...";

                    // The server version reported by the target web's context picks the method.
                    // Values above 2 use RestoreFolderAsync, which also applies moderation status.
                    // Lower values use RestoreFolderSP2010Async, which instead writes back list
                    // versioning settings when a server or web error occurs.
                    if ((int)this.TargetList.ParentWeb.Context.Version > 2)
                        await this.RestoreFolderAsync(this.FileInfoCache);
                    else
                        await this.RestoreFolderSP2010Async(this.FileInfoCache);
                }

                // This runs after either content path, whether it succeeded or not, and uses the
                // same archived entry for the permission data.
                this.Client.Handler.RestoreStats.StatusMessage = "Restoring '" + this.FileInfoCache.ArchiveEntity.Name + "' folder permissions...";
                await this.RestoreItemPermissionsAsync(this.FileInfoCache);
            }
            catch (Exception ex)
            {
                // Any exception from the steps above, including the permission restore, ends here
                // and is only logged.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "ExecuteFolderAsync", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Creates the folder as a list item in a fresh site context, copies archived properties
        /// onto it, and saves it in one round trip. It then applies moderation status, writes back
        /// the list's checkout and moderation settings, records the new item id in SyncState, and
        /// reports Done or Failed.
        /// </summary>
        private async Task RestoreFolderAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                using (var context = CreateSiteClientContext())
                {
                    List destinationList = null;
                    bool forceCheckout = false;
                    bool isRestoreSuccess = true;

                    ListItemCreationInformation itemCreateInfo = new ListItemCreationInformation();
                    ListItem fileItem = null;
                    string directoryRelativeURl = string.Empty;
                    // A value of -1 means no moderation status will be applied. It is replaced
                    // with the code read from the archived _ModerationStatus after the item is
                    // saved.
                    int moderationStatus = -1;
                    bool isMajorVersion = false;
                    bool enableModeration = false;
                    // Records whether the archived copy was a major version. It only matters when
                    // the target list has both moderation and minor versions enabled.
                    bool isArchivedMajorVersion = fileSystemInfoCache.ArchiveEntity.IsMajorVersion;
                    var destinationMetaData = fileSystemInfoCache.ContainingList.ListMetadata;

                    try
                    {
                        // The list is fetched again by title in this context, because TargetList
                        // is a cache. ExecuteQueryAsync must run before ForceCheckout and
                        // EnableModeration can be read.
                        destinationList = context.Web.Lists.GetByTitle(this.TargetList.Title);
                        context.Load(destinationList);
                        await context.ExecuteQueryAsync();

                        forceCheckout = destinationList.ForceCheckout;
                        enableModeration = destinationList.EnableModeration;

                        // isMajorVersion becomes true only when moderation and minor versions are
                        // both on and the archived entry is a major version. Together with
                        // enableModeration, it decides whether the moderation step after saving
                        // runs.
                        if (destinationList.EnableModeration == true && destinationList.EnableMinorVersions == true && isArchivedMajorVersion)
                            isMajorVersion = true;

                        // The instance field is overwritten with this entry's archived properties.
                        // DeleteUnNecessaryFields, the resolvers and the moderation step all read
                        // from this same map afterwards.
                        this.FieldNameMap = await fileSystemInfoCache.Properties;

                        string destinationListURL = await this.TargetList.ServerRelativeUrl;
                        // Drops keys that describe the archived item's file-system identity, so
                        // the loop below does not try to write them onto the new folder.
                        this.DeleteUnNecessaryFields();
                        // Builds the parent path. Example: list URL "/Lib/" with RestoreUrl "A/B/"
                        // gives "/Lib/A/B"; an empty RestoreUrl gives "/Lib". This value is also
                        // the path passed to the status update.
                        if (String.IsNullOrEmpty(this.RestoreUrl))
                            directoryRelativeURl = destinationListURL.TrimEnd('/');
                        else
                            directoryRelativeURl = destinationListURL.TrimEnd('/') + "/" + RestoreUrl.TrimEnd('/');

                        // AddItem only queues the folder creation: the name comes from the
                        // archived entry and the parent is the path built above. Nothing reaches
                        // the server until ExecuteQueryAsync runs after all fields are set.
                        itemCreateInfo.LeafName = fileSystemInfoCache.Name;
                        itemCreateInfo.FolderUrl = directoryRelativeURl;
                        itemCreateInfo.UnderlyingObjectType = FileSystemObjectType.Folder;

                        fileItem = destinationList.AddItem(itemCreateInfo);

                        // Get Target fields
                        IList<SPFieldCache> listFields = await this.TargetList.Fields;

                        //Override content type of the destination list
                        fileItem["ContentTypeId"] = this.FieldNameMap["ContentTypeId"];

                        if (fileItem != null)
                        {
                            // Each archived key goes through a fixed order: skip Attachments, find
                            // a target field, drop keys mapped with ActionResult -1, use a
                            // fallback value, use a mapped field when no target matches, and
                            // finally apply handling by field type. Each key has its own try, so
                            // one bad value does not stop the rest.
                            foreach (string key in this.FieldNameMap.Keys)
                            {
                                try
                                {
                                    // The plural Attachments key is skipped here because
                                    // DeleteUnNecessaryFields only removes the singular Attachment
                                    // key.
                                    if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase))
                                        continue;

                                    // The target field is looked up case-insensitively, first by
                                    // display name and then by internal name, ignoring hidden and
                                    // read-only fields. The value is still written under the
                                    // archived key, not under the matched field's internal name.
                                    SPFieldCache targetField = listFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                    if (targetField == null)
                                        targetField = listFields.FirstOrDefault(c => string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                    if (this.RestoreList != null)
                                    {
                                        // A mapping whose ActionResult is -1 excludes the key
                                        // entirely, even when a writable target field with that
                                        // name exists.
                                        var mappedAusageField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (mappedAusageField != null && mappedAusageField.ActionResult == -1)
                                            continue;
                                    }

                                    // A matching fallback field takes precedence over any target
                                    // field. Its value comes from GetFallBackFieldValueAsync and
                                    // is written under the archived key.
                                    if (this.RestoreList != null && this.RestoreList.FieldsBag.FallBackFields.Count > 0)
                                    {
                                        var selectedfallBackField = this.RestoreList.FieldsBag.FallBackFields.FirstOrDefault(f => string.Equals(f.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) || string.Equals(f.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (selectedfallBackField != null)
                                        {
                                            fileItem[key] = await GetFallBackFieldValueAsync(key, selectedfallBackField);
                                            continue;
                                        }
                                    }

                                    // When no target field matches but the key is mapped, the
                                    // value goes to the mapped field's internal name. Empty values
                                    // are skipped but still end the key. If the write throws,
                                    // control falls through, and because targetField is null
                                    // nothing else is written.
                                    if (targetField == null && this.RestoreList != null)
                                    {
                                        var mappedField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (mappedField != null)
                                        {
                                            try
                                            {
                                                string archiveFieldValue = this.FieldNameMap[key];
                                                if (!string.IsNullOrEmpty(archiveFieldValue))
                                                    fileItem[mappedField.SPFieldCache.InternalName] = archiveFieldValue;
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "BDCField", ex2.Message });
                                            }
                                        }
                                    }

                                    if (targetField != null)
                                    {
                                        // A non-empty value goes through the branches by field
                                        // type below. An empty value goes to the else branch,
                                        // which may clear the field.
                                        if (!string.IsNullOrEmpty(this.FieldNameMap[key]))
                                        {
                                            // Moderation keys are never written here. They are
                                            // applied after the item has been saved, in the
                                            // moderation step that follows ExecuteQueryAsync.
                                            if (string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                                continue;

                                            if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                // ListGuid and WebGuid are set on this instance just
                                                // before the restorer is built, because the restorer
                                                // is given this instance. An empty result leaves the
                                                // field unset.
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;

                                                var mdValue = new DocumentIdRestorer(this, key, fileSystemInfoCache.IsLatestVersion).GetMetadata;

                                                if (string.IsNullOrEmpty(mdValue))
                                                    continue;
                                                fileItem[key] = mdValue;
                                                continue;
                                            }

                                            // Fix for Keyword metadata. Added here since "ApplyMappings" is not calling while restoring a folder.
                                            if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                // For TaxKeyword the loop writes two values: a
                                                // derived MetaInfo entry listing the keyword texts,
                                                // and then the raw archived value under TaxKeyword
                                                // itself.
                                                var metadataValueArray = this.FieldNameMap[key];
                                                var finalKeywordValue = string.Empty;

                                                List<string> valueList = new List<string>();
                                                var sb = new StringBuilder();
                                                bool idFlag = false;

                                                // Characters after a '#' are collected. A ';'
                                                // discards the buffer only when it holds "-1", and a
                                                // '|' ends a term and adds it if not already
                                                // present. Example: "-1;#Red|abc;#-1;#Blue|def"
                                                // yields Red and Blue. The loop stops one short of
                                                // the end, so the last character is never examined.
                                                for (int i = 0; i < metadataValueArray.Length - 1; i++)
                                                {

                                                    if (metadataValueArray[i] == '#')
                                                    {
                                                        idFlag = true;
                                                    }
                                                    else if (metadataValueArray[i] == ';')
                                                    {
                                                        if (string.Equals(sb.ToString(), "-1"))
                                                        {
                                                            sb.Clear();
                                                            idFlag = false;
                                                        }
                                                    }
                                                    else if (metadataValueArray[i] == '|')
                                                    {
                                                        idFlag = false;

                                                        if (!valueList.Contains(sb.ToString()))
                                                            valueList.Add(sb.ToString());

                                                        sb.Clear();
                                                    }
                                                    else
                                                    {
                                                        if (idFlag == true)
                                                        {
                                                            sb.Append(metadataValueArray[i]);
                                                        }
                                                    }
                                                }
                                                // Joins the collected terms with ';'. Red and Blue
                                                // become "Red;Blue", so MetaInfo becomes
                                                // "Keywords:SW|Red;Blue". No terms gives
                                                // "Keywords:SW|".
                                                foreach (var value in valueList)
                                                {
                                                    if (string.IsNullOrEmpty(finalKeywordValue))
                                                        finalKeywordValue = value;
                                                    else
                                                        finalKeywordValue += ";" + value;
                                                }

                                                string metaInfoValue = "Keywords:SW|" + finalKeywordValue;

                                                try
                                                {
                                                    // If the MetaInfo write throws, ReplaceInvalidChar
                                                    // is tried, which changes the value only when the
                                                    // error message mentions an invalid character. A
                                                    // second failure escapes to the per-key catch.
                                                    fileItem["MetaInfo"] = metaInfoValue;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "MetaInfo", ex.Message });
                                                    metaInfoValue = ReplaceInvalidChar(metaInfoValue, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                                    fileItem["MetaInfo"] = metaInfoValue;
                                                }

                                                try
                                                {
                                                    // The raw keyword value is written unchanged. On
                                                    // failure it is retried with characters that are not
                                                    // valid in XML replaced by spaces.
                                                    fileItem[key] = this.FieldNameMap[key];
                                                    continue;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "MetaInfo1", ex.Message });
                                                    var oldkeywordMetaInfo = this.FieldNameMap[key];
                                                    var newKeywordMetaInfo = ReplaceInvalidChar(oldkeywordMetaInfo, key, ex.Message, "UpdateFileMetadata-Retry2");

                                                    fileItem[key] = newKeywordMetaInfo;

                                                    continue;
                                                }
                                            }

                                            // Date fields are parsed with the target web's locale.
                                            // If parsing fails, TryParse sets the value to
                                            // DateTime.MinValue, so the initial DateTime.Now is
                                            // never kept. Created, Modified and
                                            // DiscussionLastUpdated are relabelled as UTC and all
                                            // other dates as local, with the ticks unchanged, so
                                            // 10:00 stays 10:00 and only the Kind changes.
                                            if (this.FieldDateKinds.ContainsKey(key))
                                            {
                                                var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                                DateTime DateTimeValue = DateTime.Now;
                                                DateTime.TryParse(this.FieldNameMap[key], currentRegion, DateTimeStyles.None, out DateTimeValue);

                                                if (String.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) || String.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) || String.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))
                                                    DateTimeValue = new DateTime(DateTimeValue.Ticks, DateTimeKind.Utc);
                                                else
                                                    DateTimeValue = new DateTime(DateTimeValue.Ticks, DateTimeKind.Local);

                                                fileItem[key] = DateTimeValue;
                                                continue;
                                            }
                                            // PendingFieldNames holds the target list's URL
                                            // fields, filled by SetURLFields. Their archived text
                                            // is split into a URL and a description before it is
                                            // written.
                                            if (this.PendingFieldNames.Contains(key))
                                            {
                                                try
                                                {
                                                    var urlValue = new Microsoft.SharePoint.Client.FieldUrlValue();

                                                    var existingURLValue = this.FieldNameMap[key];

                                                    string urlValues = existingURLValue;
                                                    string urlDescription = existingURLValue;

                                                    // With a '#"' separator, the text before it becomes
                                                    // the URL, and the text after it, trimmed and with
                                                    // its last character removed, becomes the
                                                    // description. Example: 'site/page#"Home"' gives URL
                                                    // "site/page" and description "Home".
                                                    int separatorCount = existingURLValue.IndexOf("#\"");
                                                    if (separatorCount != -1 && separatorCount <= existingURLValue.Length)
                                                    {
                                                        urlValues = existingURLValue.Substring(0, separatorCount);
                                                        urlDescription = existingURLValue.Substring(separatorCount + 2).Trim();
                                                        urlDescription = urlDescription.Substring(0, urlDescription.Length - 1);

                                                        urlValue.Url = urlValues;
                                                        urlValue.Description = urlDescription;

                                                        fileItem[key] = urlValue;
                                                    }
                                                    else if (existingURLValue.IndexOf(",") != -1 && existingURLValue.Split(',').Length == 2)
                                                    {
                                                        try
                                                        {
                                                            urlValues = existingURLValue.Split(',')[0];
                                                            urlDescription = existingURLValue.Split(',')[1].Trim();
                                                        }
                                                        catch (Exception ex2)
                                                        {
                                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "URLField", targetField.InternalName, ex2.Message });
                                                        }
                                                        urlValue.Url = urlValues;
                                                        urlValue.Description = urlDescription;

                                                        fileItem[key] = urlValue;
                                                    }
                                                    else
                                                    {
                                                        fileItem[key] = this.FieldNameMap[key];
                                                    }
                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "URLField1", targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }
                                            // Person fields are turned into user values by
                                            // RestoreFieldValueResolver, which receives this
                                            // instance. Its Metadata task is awaited before
                                            // assignment, and a failure skips only this key.
                                            if (targetField.FieldType == "UserMulti" || targetField.FieldType == "User")
                                            {
                                                try
                                                {
                                                    this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                    this.WebGuid = this.Client.Context.Site.ID;
                                                    var usermdValue = new RestoreFieldValueResolver(key, targetField, this, fileSystemInfoCache.IsLatestVersion).Metadata;

                                                    fileItem[key] = await usermdValue;

                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }

                                            }
                                            // Lookup fields of all three types are resolved
                                            // through SPLookupLiteral from the archived text. A
                                            // resolution error is logged and the key is left
                                            // unset.
                                            if (targetField.FieldType == "Lookup" || targetField.FieldType == "LookupMulti" || targetField.FieldType == "LookupWithPicker")
                                            {
                                                try
                                                {
                                                    this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                    this.WebGuid = this.Client.Context.Site.ID;
                                                    var lookupLiteral = new SPLookupLiteral(key, this, targetField, fileSystemInfoCache.IsLatestVersion);
                                                    fileItem[key] = await lookupLiteral.Metadata;

                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }

                                            // Taxonomy fields get the archived string as it is. A
                                            // failed write is logged and skipped, with no
                                            // character clean-up retry.
                                            if (targetField.FieldType == "TaxonomyFieldType" || targetField.FieldType == "TaxonomyFieldTypeMulti")
                                            {
                                                try
                                                {
                                                    fileItem[key] = this.FieldNameMap[key];
                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Taxonomy Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }
                                            // Any other writable field gets the raw archived
                                            // string. If the write throws, it is retried once with
                                            // characters that are not valid in XML replaced by
                                            // spaces, and only when the error message mentions an
                                            // invalid character.
                                            try
                                            {
                                                fileItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "Field", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                string archiveFieldValue = this.FieldNameMap[key];
                                                string updatedFieldValue = ReplaceInvalidChar(archiveFieldValue, key, ex2.Message, "UpdateFileMetadata-Retry3");
                                                fileItem[key] = updatedFieldValue;
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            // An empty archived value clears the target by writing
                                            // an empty string, except for required fields,
                                            // moderation keys and date fields, which keep their
                                            // server-side values.
                                            if (!targetField.Required && !targetField.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) &&
                                                !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase) && !this.FieldDateKinds.ContainsKey(key))
                                            {
                                                fileItem[key] = string.Empty;
                                            }
                                        }
                                    }
                                    continue;
                                }
                                catch (Exception ex)
                                {
                                    // Catches any failure for a single key, including a failed
                                    // retry, and moves on to the next key.
                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "UpdateMetdata-Inner", ex.Message });
                                }
                            }

                            try
                            {
                                // Runs after the loop, so author, editor, created and modified
                                // values set here replace anything the loop wrote under those
                                // names.
                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                this.WebGuid = this.Client.Context.Site.ID;

                                //Handling of Author and Editor - For Document Lib and Picture Lib

                                if (fileSystemInfoCache.IsLatestVersion && destinationMetaData.ServerProtocolName != "Soap")
                                {
                                    // The latest version from a source whose protocol is not
                                    // "Soap" resolves users from the AuthorId and EditorId keys.
                                    // Other versions use the Author and Editor keys.
                                    var authorValue = await new RestoreFieldValueResolver("AuthorId", this).UserId;
                                    fileItem["Author"] = authorValue;
                                    var editorValue = await new RestoreFieldValueResolver("EditorId", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }
                                else
                                {
                                    var authorValue = await new RestoreFieldValueResolver("Author", this).UserId;
                                    fileItem["Author"] = authorValue;

                                    var editorValue = await new RestoreFieldValueResolver("Editor", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }

                                var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                DateTime DateTimeValue = DateTime.Now;
                                // If reading either key throws, the catch below keeps the author
                                // and editor already assigned, but neither date is set.
                                var modifiedValue = this.FieldNameMap["Modified"];
                                var createdValue = this.FieldNameMap["Created"];

                                // Values carrying an id prefix keep only the part between the
                                // first and second '#'. Example: "7;#value" splits into "7;" and
                                // "value", so "value" is used.
                                if (modifiedValue.Contains(";#"))
                                {
                                    modifiedValue = modifiedValue.Split('#')[1];
                                }

                                if (createdValue.Contains(";#"))
                                {
                                    createdValue = createdValue.Split('#')[1];
                                }

                                // Unlike the loop, no Kind is forced here. A value that fails to
                                // parse is written as DateTime.MinValue.
                                DateTime.TryParse(modifiedValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Modified"] = DateTimeValue;

                                DateTime.TryParse(createdValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Created"] = DateTimeValue;
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderAsync", new string[] { "Modified values", ex.Message });
                            }
                        }

                        //Set File Properties
                        fileItem.Update();
                        // One round trip creates the folder with all queued field values, then
                        // loads the item back so that its ID can be read. If it fails, the outer
                        // catch marks the restore Failed and skips the moderation and settings
                        // steps.
                        context.Load(fileItem);
                        await context.ExecuteQueryAsync();

                        // GetModerationStatusCode turns the archived status text into a code. The
                        // code -1 means no status is applied below.
                        moderationStatus = this.GetModerationStatusCode(this.FieldNameMap["_ModerationStatus"]);

                        // Runs only when moderation is on or the item counts as a major version.
                        // Code 0 sets the status, writes EnableModeration back and saves both list
                        // and item. Other codes set the status and, when the archived key exists,
                        // the moderation comments.
                        if ((isMajorVersion || enableModeration) && moderationStatus != -1)
                        {
                            if (moderationStatus == 0)
                            {
                                fileItem["_ModerationStatus"] = moderationStatus;
                                destinationList.EnableModeration = enableModeration;
                                destinationList.Update();
                                fileItem.Update();
                                await context.ExecuteQueryAsync();
                            }
                            else
                            {
                                try
                                {
                                    fileItem["_ModerationStatus"] = moderationStatus;
                                    // FirstOrDefault on a key/value pair returns a pair with a
                                    // null Key when nothing matches, so comments are copied only
                                    // when a key named _ModerationComments exists, compared
                                    // case-insensitively. If setting them throws, the catch sets
                                    // only the comments.
                                    if (this.FieldNameMap.FirstOrDefault(m => string.Equals(m.Key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase)).Key != null)
                                        fileItem["_ModerationComments"] = this.FieldNameMap["_ModerationComments"];
                                }
                                catch (Exception)
                                {
                                    string moderationComments = this.FieldNameMap["_ModerationComments"];
                                    fileItem["_ModerationComments"] = moderationComments;
                                }
                                fileItem.Update();
                                await context.ExecuteQueryAsync();
                            }
                        }

                        // Writes back the ForceCheckout and EnableModeration values read at the
                        // start. This runs on every path that reaches this point, not only after
                        // the moderation step.
                        destinationList.EnableModeration = enableModeration;
                        destinationList.ForceCheckout = forceCheckout;
                        destinationList.Update();
                        await context.ExecuteQueryAsync();

                        // SyncState receives the ID of the created item, which the load after
                        // saving made available.
                        if (fileItem != null && fileItem["ID"] != null)
                        {
                            this.SyncState = fileItem.Id;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure from loading the list onward lands here and marks the
                        // restore Failed. Later steps, such as writing settings back, are skipped.
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderAsync", new string[] { "UpdateMetdata", ex.Message });
                        isRestoreSuccess = false;
                    }

                    // The status is always reported with the parent path. If the failure came
                    // before that path was built, the path is still an empty string.
                    UpdateRestoreStatusAsync(fileSystemInfoCache, isRestoreSuccess ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.Folder, directoryRelativeURl);
                }
            }
            catch (Exception ex)
            {
                // Only failures outside the inner try reach here, such as creating the context. No
                // status update is sent in that case.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderAsync", new string[] { "Context-Error", ex.Message });
            }
        }

        /// <summary>
        /// Older-server variant of RestoreFolderAsync with the same key-by-key copy. It applies no
        /// moderation status. After a ServerException or WebException it writes the list's
        /// ForceCheckout and EnableVersioning values back, but only if they were read successfully.
        /// </summary>
        private async Task RestoreFolderSP2010Async(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                using (var context = CreateSiteClientContext())
                {
                    List destinationList = null;
                    bool forceCheckout = false;
                    bool isRestoreSuccess = true;
                    bool EnableVersioning = false;
                    // settingsRead stays false until the list has loaded, so the write-back in the
                    // error handlers never runs with default values in place of the list's real
                    // settings.
                    bool settingsRead = false;

                    ListItemCreationInformation itemCreateInfo = new ListItemCreationInformation();
                    ListItem fileItem = null;
                    string directoryRelativeURl = string.Empty;
                    var destinationMetaData = fileSystemInfoCache.ContainingList.ListMetadata;

                    try
                    {
                        destinationList = context.Web.Lists.GetByTitle(this.TargetList.Title);
                        context.Load(destinationList);
                        await context.ExecuteQueryAsync();

                        forceCheckout = destinationList.ForceCheckout;
                        // This variant keeps EnableVersioning rather than the moderation flags,
                        // because the write-back in its error handlers restores versioning.
                        EnableVersioning = destinationList.EnableVersioning;
                        settingsRead = true;

                        // The archived properties replace FieldNameMap on this instance before the
                        // key clean-up and the loop, as in the newer-server variant.
                        this.FieldNameMap = await fileSystemInfoCache.Properties;

                        string destinationListURL = await this.TargetList.ServerRelativeUrl;
                        this.DeleteUnNecessaryFields();
                        if (String.IsNullOrEmpty(this.RestoreUrl))
                            directoryRelativeURl = destinationListURL.TrimEnd('/');
                        else
                            directoryRelativeURl = destinationListURL.TrimEnd('/') + "/" + RestoreUrl.TrimEnd('/');

                        itemCreateInfo.LeafName = fileSystemInfoCache.Name;
                        itemCreateInfo.FolderUrl = directoryRelativeURl;
                        itemCreateInfo.UnderlyingObjectType = FileSystemObjectType.Folder;

                        // Queues the folder creation under the computed parent; no request is sent
                        // yet. The same parent path is later reported in the status update.
                        fileItem = destinationList.AddItem(itemCreateInfo);

                        // Get Target fields
                        IList<SPFieldCache> listFields = await this.TargetList.Fields;

                        //Override content type of the destination list
                        fileItem["ContentTypeId"] = this.FieldNameMap["ContentTypeId"];

                        if (fileItem != null)
                        {
                            // Each key runs through the same sequence of lookups and type branches
                            // as in RestoreFolderAsync. Its own try and catch keep a failure on
                            // one key from stopping the rest.
                            foreach (string key in this.FieldNameMap.Keys)
                            {
                                try
                                {
                                    if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase))
                                        continue;

                                    // A display-name match takes precedence over an internal-name
                                    // match. Because hidden and read-only fields are excluded, the
                                    // Hidden check in the empty-value branch below can never
                                    // exclude anything.
                                    SPFieldCache targetField = listFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                    if (targetField == null)
                                        targetField = listFields.FirstOrDefault(c => string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                    if (this.RestoreList != null)
                                    {
                                        var mappedAusageField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (mappedAusageField != null && mappedAusageField.ActionResult == -1)
                                            continue;
                                    }

                                    // A fallback value is used only when RestoreList exists and
                                    // has at least one fallback field. The match is by display or
                                    // internal name, ignoring case.
                                    if (this.RestoreList != null && this.RestoreList.FieldsBag.FallBackFields.Count > 0)
                                    {
                                        var selectedfallBackField = this.RestoreList.FieldsBag.FallBackFields.FirstOrDefault(f => string.Equals(f.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) || string.Equals(f.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (selectedfallBackField != null)
                                        {
                                            fileItem[key] = await GetFallBackFieldValueAsync(key, selectedfallBackField);
                                            continue;
                                        }
                                    }

                                    if (targetField == null && this.RestoreList != null)
                                    {
                                        var mappedField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                        if (mappedField != null)
                                        {
                                            try
                                            {
                                                string archiveFieldValue = this.FieldNameMap[key];
                                                if (!string.IsNullOrEmpty(archiveFieldValue))
                                                    fileItem[mappedField.SPFieldCache.InternalName] = archiveFieldValue;
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "BDCField", ex2.Message });
                                            }
                                        }
                                    }

                                    if (targetField != null)
                                    {
                                        // An empty string or null value goes to the else branch.
                                        // Only non-empty values reach the type handling.
                                        if (!string.IsNullOrEmpty(this.FieldNameMap[key]))
                                        {
                                            if (string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) ||
                                                string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                                continue;

                                            // The document id URL comes from DocumentIdRestorer,
                                            // built after ListGuid and WebGuid are refreshed from
                                            // the current source and site. An empty result writes
                                            // nothing.
                                            if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                var mdValue = new DocumentIdRestorer(this, key, fileSystemInfoCache.IsLatestVersion).GetMetadata;

                                                if (string.IsNullOrEmpty(mdValue))
                                                    continue;
                                                fileItem[key] = mdValue;
                                                continue;
                                            }

                                            // Fix for Keyword metadata. Added here since "ApplyMappings" is not calling while restoring a folder.
                                            if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                var metadataValueArray = this.FieldNameMap[key];
                                                var finalKeywordValue = string.Empty;

                                                List<string> valueList = new List<string>();
                                                var sb = new StringBuilder();
                                                bool idFlag = false;

                                                // This scan has the same rules and bound as the
                                                // newer-server variant: the final character is not
                                                // examined, so a term can only be closed by a '|'
                                                // that appears before the last position.
                                                for (int i = 0; i < metadataValueArray.Length - 1; i++)
                                                {

                                                    if (metadataValueArray[i] == '#')
                                                    {
                                                        idFlag = true;
                                                    }
                                                    else if (metadataValueArray[i] == ';')
                                                    {
                                                        if (string.Equals(sb.ToString(), "-1"))
                                                        {
                                                            sb.Clear();
                                                            idFlag = false;
                                                        }
                                                    }
                                                    else if (metadataValueArray[i] == '|')
                                                    {
                                                        idFlag = false;

                                                        if (!valueList.Contains(sb.ToString()))
                                                            valueList.Add(sb.ToString());

                                                        sb.Clear();
                                                    }
                                                    else
                                                    {
                                                        if (idFlag == true)
                                                        {
                                                            sb.Append(metadataValueArray[i]);
                                                        }
                                                    }
                                                }
                                                foreach (var value in valueList)
                                                {
                                                    if (string.IsNullOrEmpty(finalKeywordValue))
                                                        finalKeywordValue = value;
                                                    else
                                                        finalKeywordValue += ";" + value;
                                                }

                                                // This variant writes only the keyword entry to
                                                // MetaInfo, with no document-set refresh entry.
                                                string metaInfoValue = "Keywords:SW|" + finalKeywordValue;

                                                try
                                                {
                                                    fileItem["MetaInfo"] = metaInfoValue;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "MetaInfo", ex.Message });
                                                    metaInfoValue = ReplaceInvalidChar(metaInfoValue, "MetaInfo", ex.Message, "UpdateFileMetadata-Retry1");
                                                    fileItem["MetaInfo"] = metaInfoValue;
                                                }

                                                try
                                                {
                                                    fileItem[key] = this.FieldNameMap[key];
                                                    continue;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "MetaInfo1", ex.Message });
                                                    var oldkeywordMetaInfo = this.FieldNameMap[key];
                                                    var newKeywordMetaInfo = ReplaceInvalidChar(oldkeywordMetaInfo, key, ex.Message, "UpdateFileMetadata-Retry2");

                                                    fileItem[key] = newKeywordMetaInfo;

                                                    continue;
                                                }
                                            }

                                            // The locale comes from TargetList.ParentWeb.LocaleId
                                            // each time a date key is seen, and the Kind is chosen
                                            // by key name rather than by the entry in
                                            // FieldDateKinds.
                                            if (this.FieldDateKinds.ContainsKey(key))
                                            {
                                                var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                                DateTime DateTimeValue = DateTime.Now;
                                                DateTime.TryParse(this.FieldNameMap[key], currentRegion, DateTimeStyles.None, out DateTimeValue);

                                                if (String.Equals(key, "Created", StringComparison.InvariantCultureIgnoreCase) || String.Equals(key, "Modified", StringComparison.InvariantCultureIgnoreCase) || String.Equals(key, "DiscussionLastUpdated", StringComparison.InvariantCultureIgnoreCase))
                                                    DateTimeValue = new DateTime(DateTimeValue.Ticks, DateTimeKind.Utc);
                                                else
                                                    DateTimeValue = new DateTime(DateTimeValue.Ticks, DateTimeKind.Local);

                                                fileItem[key] = DateTimeValue;
                                                continue;
                                            }
                                            if (this.PendingFieldNames.Contains(key))
                                            {
                                                try
                                                {
                                                    var urlValue = new Microsoft.SharePoint.Client.FieldUrlValue();

                                                    var existingURLValue = this.FieldNameMap[key];

                                                    string urlValues = existingURLValue;
                                                    string urlDescription = existingURLValue;

                                                    // Only the '#"' form removes a trailing character
                                                    // from the description. The comma form just trims
                                                    // spaces.
                                                    int separatorCount = existingURLValue.IndexOf("#\"");
                                                    if (separatorCount != -1 && separatorCount <= existingURLValue.Length)
                                                    {
                                                        urlValues = existingURLValue.Substring(0, separatorCount);
                                                        urlDescription = existingURLValue.Substring(separatorCount + 2).Trim();
                                                        urlDescription = urlDescription.Substring(0, urlDescription.Length - 1);

                                                        urlValue.Url = urlValues;
                                                        urlValue.Description = urlDescription;

                                                        fileItem[key] = urlValue;
                                                    }
                                                    else if (existingURLValue.IndexOf(",") != -1 && existingURLValue.Split(',').Length == 2)
                                                    {
                                                        try
                                                        {
                                                            urlValues = existingURLValue.Split(',')[0];
                                                            urlDescription = existingURLValue.Split(',')[1].Trim();
                                                        }
                                                        catch (Exception ex2)
                                                        {
                                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "URLField", targetField.InternalName, ex2.Message });
                                                        }
                                                        urlValue.Url = urlValues;
                                                        urlValue.Description = urlDescription;

                                                        fileItem[key] = urlValue;
                                                    }
                                                    else
                                                    {
                                                        fileItem[key] = this.FieldNameMap[key];
                                                    }
                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "URLField1", targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }

                                            // Person and group fields use the same resolver as the
                                            // newer-server variant. On failure, the log entry
                                            // names this method and the key is left unset.
                                            if (targetField.FieldType == "UserMulti" || targetField.FieldType == "User")
                                            {
                                                try
                                                {
                                                    this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                    this.WebGuid = this.Client.Context.Site.ID;
                                                    var usermdValue = new RestoreFieldValueResolver(key, targetField, this, fileSystemInfoCache.IsLatestVersion).Metadata;

                                                    fileItem[key] = await usermdValue;

                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }

                                            }
                                            if (targetField.FieldType == "Lookup" || targetField.FieldType == "LookupMulti" || targetField.FieldType == "LookupWithPicker")
                                            {
                                                try
                                                {
                                                    this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                    this.WebGuid = this.Client.Context.Site.ID;
                                                    var lookupLiteral = new SPLookupLiteral(key, this, targetField, fileSystemInfoCache.IsLatestVersion);
                                                    fileItem[key] = await lookupLiteral.Metadata;

                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }

                                            // Taxonomy values are copied as raw text. No
                                            // characters are cleaned up on failure, unlike the
                                            // general branch below.
                                            if (targetField.FieldType == "TaxonomyFieldType" || targetField.FieldType == "TaxonomyFieldTypeMulti")
                                            {
                                                try
                                                {
                                                    fileItem[key] = this.FieldNameMap[key];
                                                    continue;
                                                }
                                                catch (Exception ex2)
                                                {
                                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "Field", "Taxonomy Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                    continue;
                                                }
                                            }
                                            // General fields: the raw text is written first, and
                                            // the retry with cleaned-up characters happens only
                                            // from the catch.
                                            try
                                            {
                                                fileItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileSP2010Async", new string[] { "Field", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                string archiveFieldValue = this.FieldNameMap[key];
                                                string updatedFieldValue = ReplaceInvalidChar(archiveFieldValue, key, ex2.Message, "UpdateFileMetadata-Retry3");
                                                fileItem[key] = updatedFieldValue;
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            // Clearing applies only to optional, non-moderation,
                                            // non-date fields whose archived value is empty, so
                                            // required fields keep their server values.
                                            if (!targetField.Required && !targetField.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) &&
                                                !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase) && !this.FieldDateKinds.ContainsKey(key))
                                            {
                                                fileItem[key] = string.Empty;
                                            }
                                        }
                                    }
                                    continue;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "UpdateMetdata-Inner", ex.Message });
                                }
                            }

                            // The item-level author, editor, created and modified values are set
                            // last, so they replace anything the loop wrote under those names.
                            try
                            {
                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                this.WebGuid = this.Client.Context.Site.ID;

                                //Handling of Author and Editor - For Document Lib and Picture Lib

                                if (fileSystemInfoCache.IsLatestVersion && destinationMetaData.ServerProtocolName != "Soap")
                                {
                                    var authorValue = await new RestoreFieldValueResolver("AuthorId", this).UserId;
                                    fileItem["Author"] = authorValue;
                                    var editorValue = await new RestoreFieldValueResolver("EditorId", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }
                                else
                                {
                                    var authorValue = await new RestoreFieldValueResolver("Author", this).UserId;
                                    fileItem["Author"] = authorValue;

                                    var editorValue = await new RestoreFieldValueResolver("Editor", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }

                                // The created and modified dates use the target web's locale and
                                // keep whatever Kind parsing produced. A value that fails to parse
                                // becomes DateTime.MinValue.
                                var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                DateTime DateTimeValue = DateTime.Now;
                                var modifiedValue = this.FieldNameMap["Modified"];
                                var createdValue = this.FieldNameMap["Created"];

                                if (modifiedValue.Contains(";#"))
                                {
                                    modifiedValue = modifiedValue.Split('#')[1];
                                }

                                if (createdValue.Contains(";#"))
                                {
                                    createdValue = createdValue.Split('#')[1];
                                }

                                DateTime.TryParse(modifiedValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Modified"] = DateTimeValue;

                                DateTime.TryParse(createdValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Created"] = DateTimeValue;
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "Modified values", ex.Message });
                            }
                        }

                        //Set File Properties
                        fileItem.Update();
                        // A single request creates the folder and applies all fields. Loading the
                        // item back makes its ID available for SyncState.
                        context.Load(fileItem);
                        await context.ExecuteQueryAsync();

                        if (fileItem != null && fileItem["ID"] != null)
                        {
                            this.SyncState = fileItem.Id;
                        }
                    }
                    catch (ServerException exception)
                    {
                        // A server error marks the restore failed and logs the archived path. If
                        // the settings had been read, ForceCheckout and EnableVersioning are
                        // written back in a further request.
                        isRestoreSuccess = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "ServerException", fileSystemInfoCache.FullName, exception.Message });

                        if (settingsRead)
                        {
                            destinationList.ForceCheckout = forceCheckout;
                            destinationList.EnableVersioning = EnableVersioning;
                            destinationList.Update();

                            await context.ExecuteQueryAsync();
                        }
                    }
                    catch (WebException exception)
                    {
                        // A web error is handled the same way as a server error: it is logged with
                        // the archived path, and the settings are written back only when they were
                        // read.
                        isRestoreSuccess = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "WebException", fileSystemInfoCache.FullName, exception.Message });

                        if (settingsRead)
                        {
                            destinationList.ForceCheckout = forceCheckout;
                            destinationList.EnableVersioning = EnableVersioning;
                            destinationList.Update();

                            await context.ExecuteQueryAsync();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Other exceptions only log and mark the restore failed; the list settings
                        // are not written back.
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "UpdateMetdata", ex.Message });
                        isRestoreSuccess = false;
                    }

                    // Reports Folder as the item type with the parent path, whether or not the
                    // restore succeeded.
                    UpdateRestoreStatusAsync(fileSystemInfoCache, isRestoreSuccess ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.Folder, directoryRelativeURl);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFolderSP2010Async", new string[] { "Context-Error", ex.Message });
            }
        }

        /// <summary>
        /// Creates a document set as a folder item with the given content type id and saves it. It
        /// then copies archived properties, sets author, editor and dates, and saves again. After
        /// that it limits the folder's allowed content types to those named in the content type
        /// schema and creates the schema's default documents inside it.
        /// </summary>
        private async Task RestoreDocumentSetAsync(string contentTypeID)
        {
            string destinationListUrl = "";
            // The untruncated archived name. It is used for Title and for the folder address built
            // after saving, while a possibly shortened copy is used as the leaf name.
            string directoryName = this.FileInfoCache.Name;

            // Properties are loaded before the context is created and outside any try, so an
            // exception here propagates to ExecuteFolderAsync without a status update.
            this.FieldNameMap = await this.FileInfoCache.Properties;
            bool isRestoreSuccess = true;
            string directoryRelativeURl = string.Empty;

            using (var context = CreateSiteClientContext())
            {
                try
                {
                    try
                    {
                        var destinationMetaData = this.FileInfoCache.ContainingList.ListMetadata;

                        destinationListUrl = await this.TargetList.ServerRelativeUrl;
                        IList<SPFieldCache> listFields = await this.TargetList.Fields;

                        if (String.IsNullOrEmpty(this.RestoreUrl))
                            directoryRelativeURl = destinationListUrl.TrimEnd('/');
                        else
                            directoryRelativeURl = destinationListUrl.TrimEnd('/') + "/" + this.RestoreUrl.TrimEnd('/');

                        // Unlike the folder methods, the list is resolved by the cached list's ID
                        // rather than by its title. No settings are loaded first.
                        var destinationList = context.Web.Lists.GetById(this.TargetList.ID);

                        ListItemCreationInformation itemCreateInfo = new ListItemCreationInformation();
                        itemCreateInfo.UnderlyingObjectType = FileSystemObjectType.Folder;

                        // Leaf names over 128 characters are cut down. Example: a 130-character
                        // name keeps its first 128 characters.
                        string finalDirectoryName = directoryName;
                        if (!string.IsNullOrEmpty(finalDirectoryName) && finalDirectoryName.Length > 128)
                            finalDirectoryName = finalDirectoryName.Substring(0, 128);

                        if (!string.IsNullOrEmpty(finalDirectoryName))
                        {
                            // Collects every character that is not valid in XML and replaces each
                            // one with a space in the leaf name. Example: "A", U+0001, "B" becomes
                            // "A B".
                            string sanitizedfinalFileName = new string(finalDirectoryName.Where(character => !XmlConvert.IsXmlChar(character)).ToArray());

                            foreach (char fileNameChar in sanitizedfinalFileName)
                                finalDirectoryName = finalDirectoryName.Replace(fileNameChar, ' ');

                        }

                        itemCreateInfo.LeafName = finalDirectoryName;
                        itemCreateInfo.FolderUrl = directoryRelativeURl;

                        ListItem fileItem = destinationList.AddItem(itemCreateInfo);

                        //Override content type of the destination list
                        fileItem["ContentTypeId"] = contentTypeID;

                        try
                        {
                            // Title gets the full name. If that assignment throws, the name is
                            // cleaned up and assigned again, and the cleaned-up name is then also
                            // used for the folder address later.
                            fileItem["Title"] = directoryName;
                        }
                        catch (Exception ex)
                        {
                            directoryName = ReplaceInvalidChar(directoryName, "Title", ex.Message, "CreateDocumentSet-Retry4");
                            fileItem["Title"] = directoryName;
                        }

                        // These two fields mark the item as a document set. MetaInfo records the
                        // current UTC time, formatted with the current culture.
                        fileItem["HTML_x0020_File_x0020_Type"] = "SharePoint.DocumentSet";
                        fileItem["MetaInfo"] = "docset_LastRefresh:SW|" + DateTime.UtcNow.ToString();

                        try
                        {
                            // The first round trip creates the item. A server error is only logged
                            // and does not mark failure. Any other error marks the restore failed,
                            // but the method still goes on to set properties.
                            fileItem.Update();
                            await context.ExecuteQueryAsync();
                        }
                        catch (ServerException siEx)
                        {
                            try
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "ServerException - Inner", siEx.Message });
                            }
                            catch (Exception exp)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "ServerException", exp.Message });
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "Update Item", ex.Message });
                            isRestoreSuccess = false;
                        }

                        //Handling Folder properties
                        if (this.FieldNameMap != null)
                        {
                            // Removes file-system and identity keys before copying, including
                            // _dlc_DocIdUrl, which the folder methods keep.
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
                            this.FieldNameMap.Remove("_dlc_DocIdUrl");

                            // Unlike the folder methods, this loop has no try per key. An
                            // exception outside a branch's own try leaves the loop and reaches the
                            // outer catches, so the whole document set is marked failed.
                            foreach (string key in this.FieldNameMap.Keys)
                            {
                                if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase))
                                    continue;

                                // The field matching and mapping checks follow the folder methods:
                                // display name first, then internal name, with hidden and
                                // read-only fields excluded.
                                SPFieldCache targetField = listFields.FirstOrDefault(c => string.Equals(c.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                if (targetField == null)
                                    targetField = listFields.FirstOrDefault(c => string.Equals(c.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && c.Hidden == false && c.ReadOnlyField == false);

                                if (this.RestoreList != null)
                                {
                                    var mappedAusageField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                    if (mappedAusageField != null && mappedAusageField.ActionResult == -1)
                                        continue;
                                }

                                if (this.RestoreList != null && this.RestoreList.FieldsBag.FallBackFields.Count > 0)
                                {
                                    var selectedfallBackField = this.RestoreList.FieldsBag.FallBackFields.FirstOrDefault(f => string.Equals(f.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) || string.Equals(f.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                    if (selectedfallBackField != null)
                                    {
                                        fileItem[key] = await GetFallBackFieldValueAsync(key, selectedfallBackField);
                                        continue;
                                    }
                                }

                                // A mapped field receives the value only when the archived value
                                // is non-empty. A failed write falls through with targetField
                                // still null, so nothing is written for that key.
                                if (targetField == null && this.RestoreList != null)
                                {
                                    var mappedField = this.RestoreList.MappedFields.FirstOrDefault(c => string.Equals(c.ArchiveFieldCache.InternalName, key, StringComparison.InvariantCultureIgnoreCase));

                                    if (mappedField != null)
                                    {
                                        try
                                        {
                                            string archiveFieldValue = this.FieldNameMap[key];
                                            if (!string.IsNullOrEmpty(archiveFieldValue))
                                                fileItem[mappedField.SPFieldCache.InternalName] = archiveFieldValue;
                                            continue;
                                        }
                                        catch (Exception ex2)
                                        {
                                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "BDCField", ex2.Message });
                                        }
                                    }
                                }

                                if (targetField != null)
                                {
                                    if (!string.IsNullOrEmpty(this.FieldNameMap[key]))
                                    {
                                        if (string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) ||
                                            string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase))
                                            continue;

                                        if (string.Equals(key, "_dlc_DocIdUrl", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                            this.WebGuid = this.Client.Context.Site.ID;
                                            var mdValue = new DocumentIdRestorer(this, key, this.FileInfoCache.IsLatestVersion).GetMetadata;

                                            if (string.IsNullOrEmpty(mdValue))
                                                continue;
                                            fileItem[key] = mdValue;
                                            continue;
                                        }

                                        // Fix for Keyword metadata. Added here since "ApplyMappings" is not calling while restoring a folder.
                                        if (string.Equals(key, "TaxKeyword", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            var metadataValueArray = this.FieldNameMap[key];
                                            var finalKeywordValue = string.Empty;

                                            List<string> valueList = new List<string>();
                                            var sb = new StringBuilder();
                                            bool idFlag = false;

                                            // This scan examines every character, including the
                                            // last, so a final '|' still closes a term. The
                                            // keyword rules are otherwise the same as in the
                                            // folder methods.
                                            for (int i = 0; i <= metadataValueArray.Length - 1; i++)
                                            {

                                                if (metadataValueArray[i] == '#')
                                                {
                                                    idFlag = true;
                                                }
                                                else if (metadataValueArray[i] == ';')
                                                {
                                                    if (string.Equals(sb.ToString(), "-1"))
                                                    {
                                                        sb.Clear();
                                                        idFlag = false;
                                                    }
                                                }
                                                else if (metadataValueArray[i] == '|')
                                                {
                                                    idFlag = false;

                                                    if (!valueList.Contains(sb.ToString()))
                                                        valueList.Add(sb.ToString());

                                                    sb.Clear();
                                                }
                                                else
                                                {
                                                    if (idFlag == true)
                                                    {
                                                        sb.Append(metadataValueArray[i]);
                                                    }
                                                }
                                            }
                                            foreach (var value in valueList)
                                            {
                                                if (string.IsNullOrEmpty(finalKeywordValue))
                                                    finalKeywordValue = value;
                                                else
                                                    finalKeywordValue += ";" + value;
                                            }

                                            // MetaInfo is rewritten with both entries on separate
                                            // lines. Example: terms Red and Blue give
                                            // "Keywords:SW|Red;Blue", a newline, then the refresh
                                            // entry with the current UTC time.
                                            string metaInfoValue = "Keywords:SW|" + finalKeywordValue + "\ndocset_LastRefresh:SW|" + DateTime.UtcNow.ToString();

                                            try
                                            {
                                                fileItem["MetaInfo"] = metaInfoValue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "TaxKeyword - Inner", ex.Message });
                                                metaInfoValue = ReplaceInvalidChar(metaInfoValue, "MetaInfo", ex.Message, "CreateDocumentSet-Retry1");
                                                fileItem["MetaInfo"] = metaInfoValue;
                                            }

                                            try
                                            {
                                                fileItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "TaxKeyword", ex.Message });
                                                var oldkeywordMetaInfo = this.FieldNameMap[key];
                                                var newKeywordMetaInfo = ReplaceInvalidChar(oldkeywordMetaInfo, key, ex.Message, "CreateDocumentSet-Retry2");

                                                fileItem[key] = newKeywordMetaInfo;

                                                continue;
                                            }
                                        }

                                        // Here the Kind comes from FieldDateKinds. Only keys
                                        // recorded as UTC are relabelled, and any other key keeps
                                        // the Kind that parsing produced.
                                        if (this.FieldDateKinds.ContainsKey(key))
                                        {
                                            var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                            DateTime DateTimeValue = DateTime.Now;
                                            DateTime.TryParse(this.FieldNameMap[key], currentRegion, DateTimeStyles.None, out DateTimeValue);

                                            if (this.FieldDateKinds[key] == DateTimeKind.Utc)
                                                DateTimeValue = new DateTime(DateTimeValue.Ticks, this.FieldDateKinds[key]);

                                            fileItem[key] = DateTimeValue;
                                            continue;
                                        }
                                        // URL values are split with the same '#"' and comma rules
                                        // as in the folder methods. Errors are logged under this
                                        // method's own labels.
                                        if (this.PendingFieldNames.Contains(key))
                                        {
                                            try
                                            {
                                                var urlValue = new Microsoft.SharePoint.Client.FieldUrlValue();

                                                var existingURLValue = this.FieldNameMap[key];

                                                string urlValues = existingURLValue;
                                                string urlDescription = existingURLValue;

                                                int separatorCount = existingURLValue.IndexOf("#\"");
                                                if (separatorCount != -1 && separatorCount <= existingURLValue.Length)
                                                {
                                                    urlValues = existingURLValue.Substring(0, separatorCount);
                                                    urlDescription = existingURLValue.Substring(separatorCount + 2).Trim();
                                                    urlDescription = urlDescription.Substring(0, urlDescription.Length - 1);

                                                    urlValue.Url = urlValues;
                                                    urlValue.Description = urlDescription;
                                                    fileItem[key] = urlValue;
                                                }
                                                else if (existingURLValue.IndexOf(",") != -1 && existingURLValue.Split(',').Length == 2)
                                                {
                                                    try
                                                    {
                                                        urlValues = existingURLValue.Split(',')[0];
                                                        urlDescription = existingURLValue.Split(',')[1].Trim();
                                                    }
                                                    catch (Exception ex2)
                                                    {
                                                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "UrlField - Inner", ex2.Message });
                                                    }
                                                    urlValue.Url = urlValues;
                                                    urlValue.Description = urlDescription;

                                                    fileItem[key] = urlValue;
                                                }
                                                else
                                                {
                                                    fileItem[key] = this.FieldNameMap[key];
                                                }
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "UrlField", ex2.Message });
                                                continue;
                                            }
                                        }

                                        // User and lookup values are resolved from FileInfoCache,
                                        // because this method takes no entry parameter.
                                        if (targetField.FieldType == "UserMulti" || targetField.FieldType == "User")
                                        {
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                var usermdValue = new RestoreFieldValueResolver(key, targetField, this, this.FileInfoCache.IsLatestVersion).Metadata;
                                                fileItem[key] = await usermdValue;

                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                continue;
                                            }

                                        }
                                        if (targetField.FieldType == "Lookup" || targetField.FieldType == "LookupMulti" || targetField.FieldType == "LookupWithPicker")
                                        {
                                            try
                                            {
                                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                                this.WebGuid = this.Client.Context.Site.ID;
                                                var lookupLiteral = new SPLookupLiteral(key, this, targetField, this.FileInfoCache.IsLatestVersion);
                                                fileItem[key] = await lookupLiteral.Metadata;

                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Lookup Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                continue;
                                            }
                                        }

                                        if (targetField.FieldType == "TaxonomyFieldType" || targetField.FieldType == "TaxonomyFieldTypeMulti")
                                        {
                                            try
                                            {
                                                fileItem[key] = this.FieldNameMap[key];
                                                continue;
                                            }
                                            catch (Exception ex2)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreFileAsync", new string[] { "Field", "Taxonomy Update", targetField.FieldType, targetField.InternalName, ex2.Message });
                                                continue;
                                            }
                                        }

                                        try
                                        {
                                            fileItem[key] = this.FieldNameMap[key];
                                            continue;
                                        }
                                        catch (Exception ex2)
                                        {
                                            // A failed general write is retried with cleaned-up
                                            // characters without a log entry. A failure of the
                                            // retry escapes the loop.
                                            string archiveFieldValue = this.FieldNameMap[key];
                                            string updatedFieldValue = ReplaceInvalidChar(archiveFieldValue, key, ex2.Message, "CreateDocumentSet-Retry3");

                                            fileItem[key] = updatedFieldValue;
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        if (!targetField.Required && !targetField.Hidden && !string.Equals(key, "_ModerationStatus", StringComparison.InvariantCultureIgnoreCase) &&
                                            !string.Equals(key, "_ModerationComments", StringComparison.InvariantCultureIgnoreCase) && !this.FieldDateKinds.ContainsKey(key))
                                            fileItem[key] = string.Empty;
                                    }
                                }
                            }

                            // Author, editor and dates are set after the loop, so they replace any
                            // values the loop wrote under those names.
                            try
                            {
                                this.ListGuid = new Guid(this.Client.currentItem.Source.SiteID);
                                this.WebGuid = this.Client.Context.Site.ID;

                                //Handling of Author and Editor - For Document Lib and Picture Lib
                                if (this.FileInfoCache.IsLatestVersion && destinationMetaData.ServerProtocolName != "Soap")
                                {
                                    var authorValue = await new RestoreFieldValueResolver("AuthorId", this).UserId;
                                    fileItem["Author"] = authorValue;
                                    var editorValue = await new RestoreFieldValueResolver("EditorId", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }
                                else
                                {
                                    var authorValue = await new RestoreFieldValueResolver("Author", this).UserId;
                                    fileItem["Author"] = authorValue;

                                    var editorValue = await new RestoreFieldValueResolver("Editor", this).UserId;
                                    fileItem["Editor"] = editorValue;
                                }

                                //This is to fix the time zone issue
                                var currentRegion = new CultureInfo(await this.TargetList.ParentWeb.LocaleId);
                                // The initial value is always replaced, because TryParse writes
                                // DateTime.MinValue when parsing fails.
                                DateTime DateTimeValue = DateTime.Now;
                                var modifiedValue = this.FieldNameMap["Modified"];
                                var createdValue = this.FieldNameMap["Created"];

                                if (modifiedValue.Contains(";#"))
                                {
                                    modifiedValue = modifiedValue.Split('#')[1];
                                }

                                if (createdValue.Contains(";#"))
                                {
                                    createdValue = createdValue.Split('#')[1];
                                }

                                DateTime.TryParse(modifiedValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Modified"] = DateTimeValue;

                                DateTime.TryParse(createdValue, currentRegion, DateTimeStyles.None, out DateTimeValue);
                                fileItem["Created"] = DateTimeValue;
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSetAsync", new string[] { "Modified values", ex.Message });
                            }
                        }

                        //Set File Properties
                        fileItem.Update();
                        // The second round trip saves all properties and loads the item so that
                        // its ID and content type id can be read.
                        context.Load(fileItem);
                        await context.ExecuteQueryAsync();

                        // SyncState is set here, before the content type and default-document
                        // steps, so it holds the new ID even if those later steps fail.
                        if (fileItem != null && fileItem["ID"] != null)
                        {
                            this.SyncState = fileItem.Id;
                        }

                        //Associate ContentType
                        var contentTypeId = fileItem["ContentTypeId"].ToString();
                        // allowedTypes is only filled when the folder's content type object is
                        // available. A null value leaves the folder's content type order
                        // unchanged.
                        List<Microsoft.SharePoint.Client.ContentTypeId> allowedTypes = null;
                        // The content type collection must be loaded before GetById. The saved
                        // item's content type id string selects the list-level content type.
                        context.Load(destinationList.ContentTypes);
                        await context.ExecuteQueryAsync();
                        var folderContentType = destinationList.ContentTypes.GetById(contentTypeId);

                        // A first load for the content type's default properties, and then a
                        // second one that requests SchemaXml explicitly, which the next steps
                        // parse.
                        context.Load(folderContentType);
                        await context.ExecuteQueryAsync();
                        context.Load(folderContentType, f => f.SchemaXml);
                        await context.ExecuteQueryAsync();

                        // GetAllowedContentTypes always returns a list. A schema without allowed
                        // types gives an empty list, not null.
                        if (folderContentType != null)
                            allowedTypes = GetAllowedContentTypes(folderContentType.SchemaXml, destinationList.ContentTypes, context);
                        // Builds the folder's server-relative address from the untruncated name.
                        // Example: parent "/Lib/A" and name "Set1" give "/Lib/A/Set1". If the leaf
                        // name was shortened or cleaned up, this address differs from it.
                        string relativeAddress = directoryRelativeURl + "/" + directoryName;

                        var folder = context.Web.GetFolderByServerRelativeUrl(relativeAddress);
                        context.Load(folder, f => f.UniqueContentTypeOrder);
                        await context.ExecuteQueryAsync();
                        // The folder's content type order is replaced with the list content types
                        // derived from the schema. An empty list is also applied.
                        if (allowedTypes != null)
                        {
                            folder.UniqueContentTypeOrder = allowedTypes;
                            context.Load(folder);
                            folder.Update();
                            await context.ExecuteQueryAsync();
                        }

                        //Process default documents
                        SetDefaultDocuments(folderContentType, relativeAddress, directoryName, new Dictionary<string, string>(), destinationList, context.Web, context);
                    }
                    catch (ServerException exception)
                    {
                        // A server error marks failure. The server's error value is logged when
                        // present, and otherwise the stack trace.
                        isRestoreSuccess = false;

                        if (exception.ServerErrorValue != null)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet1", new string[] { "Document set creation error", exception.Message, exception.ServerErrorValue });
                        }
                        else
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { "Document set creation error", exception.Message, exception.StackTrace });
                        }
                    }
                    catch (Exception ex)
                    {
                        isRestoreSuccess = false;
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "RestoreDocumentSet", new string[] { ex.Message });
                    }
                }
                finally
                {
                    // The context is disposed here before the status update below, which uses only
                    // local values.
                    if (context != null)
                    {
                        context.Dispose();
                    }
                }

                // Reports DocumentSet as the item type with the parent path. The result is Failed
                // when either save step or a later step threw.
                UpdateRestoreStatusAsync(this.FileInfoCache, isRestoreSuccess ? RestoreStatus.Done : RestoreStatus.Failed, RestoreItemType.DocumentSet, directoryRelativeURl);
            }
        }

        /// <summary>
        /// Deletes the folder at the given server-relative URL in its own context. It returns true
        /// only when the delete request completed, and on any exception it logs and returns false.
        /// </summary>
        private async Task<bool> DeleteFolderAsync(string relativeUrl)
        {
            bool isDeleted = false;
            try
            {
                using (var context = CreateSiteClientContext())
                {
                    context.Web.GetFolderByServerRelativeUrl(relativeUrl).DeleteObject();
                    await context.ExecuteQueryAsync();

                    isDeleted = true;
                }
            }
            catch (Exception ex)
            {
                isDeleted = false;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "DeleteFolderAsync", new string[] { ex.Message });
            }

            return isDeleted;
        }

        /// <summary>
        /// Reads the allowed content type ids from the document set schema and maps them to this
        /// list's content types. A list content type is kept when its parent's id string equals a
        /// listed id. A parse error returns the list as built so far.
        /// </summary>
        private List<Microsoft.SharePoint.Client.ContentTypeId> GetAllowedContentTypes(string folderSchemaXml, ContentTypeCollection allContentTypes, ClientContext context)
        {
            List<string> allowedContentTypeIds = new List<string>();
            List<Microsoft.SharePoint.Client.ContentTypeId> allowedContentTypes = new List<Microsoft.SharePoint.Client.ContentTypeId>();
            try
            {
                //Source
                XNamespace ns = XNamespace.Get("http://schemas.microsoft.com/office/documentsets/allowedcontenttypes");

                // Ids are read from AllowedContentType elements under the allowed-content-types
                // namespace, found by walking XmlDocuments and XmlDocument elements below any
                // element.
                allowedContentTypeIds = XDocument.Parse(folderSchemaXml).Descendants().Elements("XmlDocuments").Elements("XmlDocument").Elements(ns + "AllowedContentTypes").Elements("AllowedContentType").Attributes("id").Select(x => x.Value).ToList<string>();

                //Target
                if (allowedContentTypeIds != null && allowedContentTypeIds.Count() > 0)
                {
                    foreach (var contentTypeId in allowedContentTypeIds)
                    {
                        foreach (ContentType ct in allContentTypes)
                        {
                            try
                            {
                                // Each comparison loads the parent's id in a synchronous round
                                // trip. Example: 2 listed ids and 5 list content types make 10
                                // requests. Failures for single types are logged and skipped.
                                context.Load(ct.Parent, contentType => contentType.Id);
                                context.ExecuteQuery();
                                if (ct.Parent.Id.ToString() == contentTypeId)
                                {
                                    allowedContentTypes.Add(ct.Id);

                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "GetAllowedContentTypes - Inner", new string[] { ex.Message });
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "GetAllowedContentTypes", new string[] { ex.Message });
            }
            return allowedContentTypes;
        }

        // To Update the defualt files under the new folder.
        private void SetDefaultDocuments(ContentType contentType, string folderRelativeURL, string folderName, Dictionary<string, string> metadata, List destinationList, Web web, ClientContext cc)
        {
            // Copies each default document named in the content type schema from the list's forms
            // folder into the new folder. Each copy gets the document's content type id and any
            // shared field values. A failure on one document is logged and the loop continues.
            try
            {
                string tartgetdefFileURl = string.Empty;
                File newFile = null;
                FileCreationInformation newFileCreationInformation = null;
                FileCollection filesInFolder;

                FieldCollection listfields = null;

                listfields = destinationList.Fields;
                cc.Load(listfields);
                // Loads the list fields, root folder URL and title in one request, because the
                // template path and the shared field lookups depend on them.
                cc.Load(destinationList, l => l.RootFolder.ServerRelativeUrl, l => l.Title);

                cc.ExecuteQuery();

                // Templates are read from the forms folder named after the content type. Example:
                // root "/Lib" and content type "Set" give "/Lib/forms/Set".
                string formRelativeUrl = destinationList.RootFolder.ServerRelativeUrl + "/forms/" + contentType.Name;
                XDocument docSetDocument = XDocument.Parse(contentType.SchemaXml);
                // AddSetName decides whether each copied file's name gets a prefix. It is false
                // when the attribute is absent or does not parse as a boolean.
                bool isCreateNameChangeAllowed = GetAddDocumentSetNameValue(docSetDocument);
                IEnumerable<XElement> documents = GetAllDefaultDocumentInfo(docSetDocument);

                // Shared field values come only from the metadata argument.
                // RestoreDocumentSetAsync passes an empty dictionary, so no shared fields are set
                // on that path.
                Dictionary<string, string> sharedFieldDictionary = GetSharedFields(docSetDocument, metadata, listfields, cc);
                Folder folder = web.GetFolderByServerRelativeUrl(folderRelativeURL);
                cc.ExecuteQuery();
                // The folder's file collection is loaded once, and each new file is added to it.
                filesInFolder = folder.Files;
                cc.Load(filesInFolder);
                cc.ExecuteQuery();
                foreach (var defaultDoc in documents)
                {

                    try
                    {
                        // With the prefix, a template "Doc.docx" in content type "Set" becomes
                        // "Set - Doc.docx" in the new folder. Without it, the name is kept as it
                        // is.
                        if (isCreateNameChangeAllowed)
                        {
                            tartgetdefFileURl = "/" + folderRelativeURL + "/" + contentType.Name + " - " + defaultDoc.Attribute("name").Value;
                        }
                        else
                        {
                            tartgetdefFileURl = "/" + folderRelativeURL + "/" + defaultDoc.Attribute("name").Value;
                        }
                        newFileCreationInformation = new FileCreationInformation();
                        // The template is read in full through OpenBinaryDirect and copied into a
                        // byte array before the stream is disposed. The new file is then uploaded
                        // from that array.
                        using (FileInformation currentFile = File.OpenBinaryDirect(cc, formRelativeUrl + "/" + defaultDoc.Attribute("name").Value))
                        {
                            newFileCreationInformation.Content = CopyStream(currentFile.Stream);
                            newFileCreationInformation.Url = tartgetdefFileURl;
                        }
                        newFile = filesInFolder.Add(newFileCreationInformation);
                        cc.Load(newFile);
                        ListItem fileListItem = newFile.ListItemAllFields;
                        cc.Load(fileListItem);
                        // Each default document gets the content type id taken from its own
                        // idContentType attribute, and then the shared fields keyed by internal
                        // name.
                        fileListItem["ContentTypeId"] = defaultDoc.Attribute("idContentType").Value;
                        foreach (KeyValuePair<string, string> metadataValue in sharedFieldDictionary)
                        {
                            fileListItem[metadataValue.Key] = metadataValue.Value;
                        }
                        fileListItem.Update();
                        cc.ExecuteQuery();
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "SetDefaultDocuments - Inner", new string[] { ex.Message });
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures outside the per-document loop, such as loading the list or parsing the
                // schema, end the whole step; they are only logged.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "SetDefaultDocuments", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Looks up every shared field id from the schema in the list fields. When the field's
        /// title is a key in the metadata, the value is stored under the field's internal name.
        /// Each field costs one synchronous request.
        /// </summary>
        private Dictionary<string, string> GetSharedFields(XDocument docSetDocument, Dictionary<string, string> metadata, FieldCollection listfields, ClientContext targetContext)
        {
            Microsoft.SharePoint.Client.Field sharedField = null;

            XNamespace nsSharedFields = XNamespace.Get("http://schemas.microsoft.com/office/documentsets/sharedfields");
            Dictionary<string, string> sharedFieldDictionary = new Dictionary<string, string>();
            try
            {
                var sharedFieldIDsList = docSetDocument.Descendants().Elements("XmlDocuments").Elements("XmlDocument").Elements(nsSharedFields + "SharedFields").Elements("SharedField").Attributes("id").Select(x => x.Value).ToList<string>();

                if (sharedFieldIDsList != null && sharedFieldIDsList.Count() > 0)
                {
                    foreach (var sharedFieldId in sharedFieldIDsList)
                    {
                        try
                        {
                            // An id that is not a valid GUID, an unknown field, or a duplicate
                            // internal name throws here. The exception is logged, and only that
                            // field is skipped.
                            sharedField = listfields.GetById(new Guid(sharedFieldId));
                            targetContext.Load(sharedField);
                            targetContext.ExecuteQuery();
                            if (sharedField != null)
                            {
                                if (metadata.ContainsKey(sharedField.Title))
                                    sharedFieldDictionary.Add(sharedField.InternalName, metadata[sharedField.Title]);
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "GetSharedFields1", new string[] { ex.Message });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "GetSharedFields", new string[] { ex.Message });
            }
            return sharedFieldDictionary;
        }

        /// <summary>
        /// Reads the AddSetName attribute of the DefaultDocuments element. Only a value that parses
        /// as a boolean true returns true; an absent or invalid value returns false.
        /// </summary>
        private bool GetAddDocumentSetNameValue(XDocument docSetDocument)
        {
            XNamespace nsDefaultDocuments = XNamespace.Get("http://schemas.microsoft.com/office/documentsets/defaultdocuments");
            bool isDocNameChangeAllowed = false;

            try
            {
                bool.TryParse(docSetDocument.Descendants().Elements("XmlDocuments").Elements("XmlDocument").Elements(nsDefaultDocuments + "DefaultDocuments").Attributes("AddSetName").Select(x => x.Value).FirstOrDefault(), out isDocNameChangeAllowed);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "GetAddDocumentSetNameValue", new string[] { ex.Message });
            }

            return isDocNameChangeAllowed;
        }

        /// <summary>
        /// Returns a lazy query over the DefaultDocument elements. It is evaluated only when
        /// SetDefaultDocuments iterates it, inside that method's outer try.
        /// </summary>
        private IEnumerable<XElement> GetAllDefaultDocumentInfo(XDocument docSetDocument)
        {
            XNamespace nsDefaultDocuments = XNamespace.Get("http://schemas.microsoft.com/office/documentsets/defaultdocuments");

            return docSetDocument.Descendants().Elements("XmlDocuments").Elements("XmlDocument").Elements(nsDefaultDocuments + "DefaultDocuments").Elements("DefaultDocument").Select(x => x);
        }

        /// <summary>
        /// Reads the stream to its end into memory, in chunks of at most 32769 bytes. Example:
        /// 70000 bytes may arrive as 32769, 32769 and 4462 bytes, followed by a read of 0 that ends
        /// the loop. If a read throws, the bytes read so far are returned.
        /// </summary>
        private byte[] CopyStream(Stream input)
        {
            byte[] buffer = new byte[32769];

            using (MemoryStream output = new MemoryStream())
            {
                try
                {
                    int bytesRead;
                    do
                    {
                        bytesRead = input.Read(buffer, 0, buffer.Length);
                        if (bytesRead > 0)
                            output.Write(buffer, 0, bytesRead);
                    }
                    while (bytesRead != 0);
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "CopyStream", new string[] { ex.Message });
                }
                return output.ToArray();
            }
        }

        /// <summary>
        /// Changes the value only when the error message contains "invalid character". Each
        /// character that is not valid in XML is then replaced with a space. Any other error text
        /// returns the value unchanged.
        /// </summary>
        private string ReplaceInvalidChar(string metaData, string metaName, string errorInfo, string operation)
        {
            try
            {
                if (errorInfo.Contains("invalid character"))
                {
                    try
                    {
                        // Characters that are not valid in XML are gathered first. Replacing one
                        // also replaces its later copies, so the repeat entries have nothing left
                        // to change.
                        string invalidChars = new string(metaData.Where(character => !XmlConvert.IsXmlChar(character)).ToArray());

                        for (int index = 0; index < invalidChars.Length; index++)
                        {
                            var invalidChar = invalidChars[index];
                            metaData = metaData.Replace(invalidChar, ' ');
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "ReplaceInvalidChar - Inner", new string[] { string.Empty, ex.Message });
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "ReplaceInvalidChar", new string[] { ex.Message });
            }

            return metaData;
        }

        /// <summary>
        /// Returns true when a folder with the archived entry's name already exists under the
        /// target parent. Errors count as "not found", so the restore goes ahead.
        /// </summary>
        private async Task<bool> CheckFolderExistsAsync()
        {
            try
            {
                var hintFileName = string.Empty;
                var listTitle = this.FileInfoCache.ArchiveEntity.Name;

                var rootFolder = await this.TargetList.ServerRelativeUrl;

                // The same parent-path rule as the restore methods, plus the entry name. Example:
                // "/Lib/", RestoreUrl "A/" and name "F" give "/Lib/A/F".
                if (string.IsNullOrEmpty(this.RestoreUrl))
                    hintFileName = rootFolder.TrimEnd('/') + "/" + listTitle;
                else
                    hintFileName = rootFolder.TrimEnd('/') + "/" + this.RestoreUrl.TrimEnd('/') + "/" + listTitle;

                if (await this.FolderExistsAsync(hintFileName.TrimEnd('/')))
                    return true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "CheckFolderExistsAsync", new string[] { ex.Message });
            }

            return false;
        }

        /// <summary>
        /// Loads the target list's fields and fills the URL and date field sets that the restore
        /// loops consult. Errors are only logged, leaving those sets as they were.
        /// </summary>
        private async Task PrepareMetadata()
        {
            try
            {
                // The field list is awaited first. The two helpers below return void and are not
                // awaited here.
                await this.TargetList.Fields;

                SetURLFields();
                SetDateTimeList();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "PrepareMetadata", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Adds the internal name of every URL field in the target list to PendingFieldNames,
        /// skipping names already present, so the loops parse those values into URL values.
        /// </summary>
        private async void SetURLFields()
        {
            try
            {
                foreach (SPFieldCache field in await this.TargetList.Fields)
                {
                    if (field.FieldType == "URL" && !this.PendingFieldNames.Contains(field.InternalName))
                        this.PendingFieldNames.Add(field.InternalName);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "SetURLFields", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Records every date and scheduling date field as UTC in FieldDateKinds, unless it is
        /// already present. This is what routes those keys into the date-parsing branches.
        /// </summary>
        private async void SetDateTimeList()
        {
            try
            {
                foreach (SPFieldCache field in await this.TargetList.Fields)
                {
                    if (field.FieldType == "DateTime" || field.FieldType == "PublishingScheduleStartDateFieldType" || field.FieldType == "PublishingScheduleEndDateFieldType")
                    {
                        if (!this.FieldDateKinds.ContainsKey(field.InternalName))
                            this.FieldDateKinds.Add(field.InternalName, DateTimeKind.Utc);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "SetDateTimeList", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Prepares the field metadata and then checks for an existing folder. It returns true only
        /// when the folder exists, and on any error it returns false.
        /// </summary>
        private async Task<bool> BeginRestoreAsync()
        {
            bool status = false;
            try
            {
                await this.PrepareMetadata();

                status = await this.CheckFolderExistsAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "BeginRestoreAsync", new string[] { ex.Message });
            }

            return status;
        }

        /// <summary>
        /// Removes keys that describe the archived item's file-system identity, so they are never
        /// written onto the new folder. This must run after FieldNameMap has been reloaded.
        /// </summary>
        private void DeleteUnNecessaryFields()
        {
            try
            {
                this.FieldNameMap.Remove("Attachment");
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
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "UpdateMetadata", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Callback for individual file system item
        /// </summary>
        private async Task<FileSystemTraversalCallbackResult> EnumerateFolderAsyncCustom(FileSystemInfoCache sourceInfo, string relativeAddress, NameLiteral nameLiteral)
        {
            // The same per-entry rules as the inline callback in EnumerateFolderAsync: stop when
            // the handler cannot proceed or has no licensed units, prefix the address with this
            // folder's name, and restore the entry as a folder, a file or a list item.
            if (this.Client.Handler.CanProceed == false || this.Client.Handler.HaveLicensedUnits == false)
                return FileSystemTraversalCallbackResult.Break;
            relativeAddress = this.FileInfoCache.Name + "/" + relativeAddress;
            if (sourceInfo.IsDirectory)
                await SPItemRestore.CreateInstance(Client, sourceInfo, this.TargetList, RestoreSourceType.Folder, null, relativeAddress).RestoreItemCoreAsync();
            else
                await SPItemRestore.CreateInstance(Client, sourceInfo, this.TargetList, sourceInfo.ContainingList.BaseType == SPBaseType.DocumentLibrary ? RestoreSourceType.File : RestoreSourceType.ListItem, null, relativeAddress).RestoreItemCoreAsync();
            return FileSystemTraversalCallbackResult.Continue;
        }
    }
}
