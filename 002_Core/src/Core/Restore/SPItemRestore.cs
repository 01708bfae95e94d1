/*
 * Restores one archived entry (a file, folder or list item) into a target SharePoint list, with
 * each entry type as its own subclass. CreateInstance picks the subclass from the source type, and
 * the subclass does the actual write in RestoreItemCoreAsync. The base class holds the shared
 * state and helpers. These map archived users to target users through configured domain mappings
 * with several fallbacks, find target fields by decoded display name, and test whether a string
 * parses as a date. They also check whether a url exists through a fresh client context, and log
 * each outcome while updating run-wide counters with Interlocked, since many restores share those
 * counters.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Threading.Tasks;

using Microsoft.SharePoint.Client;

using Pelvera.SharePoint.Core;

using Core.Restore.Models;
using Diagnostics2;
using Core.FileSystem;
using Core.Archive;
using ContentTypeRestore;
using System.Threading;

namespace Core.Restore
{
    /// <summary>
    /// Holds the target list, its context and the file-system helpers that every entry type needs,
    /// plus per-item maps filled and read by subclasses and helpers.
    /// </summary>
    public abstract class SPItemRestore
    {
        #region Private Fields

        internal string RestoreUrl = string.Empty;
        internal string ResolvedLoginName = string.Empty;
        internal string ResolvedUserId = string.Empty;

        internal readonly RestoreClient Client;
        internal readonly SPListCache TargetList;
        internal readonly SPClaimsContext TargetContext;
        internal Core.FileSystem.FileSystemHandler FileSystemHandler;
        internal FileSystemTraversor Traverser;
        internal FileSystemInfoCache FileInfoCache;

        /// <summary>
        /// Field key to value text; taxonomy values may carry several parts joined by '|', of which
        /// GetFallBackFieldValueAsync keeps only the first.
        /// </summary>
        internal Dictionary<string, String> FieldNameMap = new Dictionary<string, String>();
        internal List<String> PendingFieldNames = new List<String>();
        internal Guid ListGuid;
        internal Guid WebGuid;

        internal SPListRestore RestoreList = null;
        internal ArchiveListCache ArchiveList;
        internal Dictionary<string, DateTimeKind> FieldDateKinds = new Dictionary<string, DateTimeKind>();

        internal abstract Task RestoreItemCoreAsync();

        #endregion
        /// <summary>
        /// Left at -1, RestoreItemPermissionsAsync skips the permissions step; any other value lets
        /// it run.
        /// </summary>
        internal int SyncState = -1;

        #region Public Constructors

        /// <summary>
        /// This overload leaves ArchiveList unset and RestoreList null, so helpers that read
        /// RestoreList.ArchiveList need the overload that takes an SPListRestore.
        /// </summary>
        public SPItemRestore(RestoreClient client, SPListCache targetList)
        {
            this.Client = client;
            this.TargetList = targetList;
            TargetContext = targetList.Context;
            FileSystemHandler = Core.FileSystem.FileSystemHandler.CreateHandler();
            this.Traverser = client.traversor;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Takes the archive list from restoreList, so restoreList must not be null here.
        /// </summary>
        public SPItemRestore(RestoreClient client, SPListCache targetList,SPListRestore restoreList)
        {
            this.Client = client;
            this.TargetList = targetList;
            TargetContext = targetList.Context;
            FileSystemHandler = Core.FileSystem.FileSystemHandler.CreateHandler();
            this.Traverser = client.traversor;
            this.ArchiveList = restoreList.ArchiveList;
            RestoreList = restoreList;
        }

        /// <summary>
        /// File and ListItem choose the constructor by whether restoreList is null, Folder always
        /// passes restoreList as given, and any other source type yields null, which callers must
        /// check.
        /// </summary>
        public static SPItemRestore CreateInstance( RestoreClient client,FileSystemInfoCache fileSystemInfoCache, SPListCache targetList, RestoreSourceType sourceType, SPListRestore restoreList, string relativeUrl = "")
        {
            if (sourceType == RestoreSourceType.File)
            {
                if (restoreList != null)
                {
                    return new SPFileRestore(client,targetList, fileSystemInfoCache, restoreList, relativeUrl);
                }
                else
                {
                    return new SPFileRestore(client,targetList, fileSystemInfoCache, relativeUrl);
                }
            }
            else if (sourceType == RestoreSourceType.Folder)
            {
                return new SPFolderRestore(client,targetList, fileSystemInfoCache, restoreList, relativeUrl);
            }
            else if (sourceType == RestoreSourceType.ListItem)
            {
                if (restoreList != null)
                {
                    return new ListItemRestore(client,targetList, fileSystemInfoCache, restoreList, relativeUrl);
                }
                else
                {
                    return new ListItemRestore(client,targetList, fileSystemInfoCache, relativeUrl);
                }
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Numeric strings "0" to "4" pass through, and the names map Approved 0, Rejected and
        /// Denied 1, Pending 2, Draft 3, Scheduled 4. Matching is case-sensitive, so "approved", an
        /// empty string or null all fall to the default of 2.
        /// </summary>
        internal int GetModerationStatusCode(string status)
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
        #endregion

        #region Internal Methods

        /// <summary>
        /// Failures are logged and not rethrown, so a permissions error does not fail the item
        /// restore.
        /// </summary>
        internal async Task RestoreItemPermissionsAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            try
            {
                if (SyncState != -1)
                {
                    PermissionsRestorer restore = new PermissionsRestorer(this.Client, this);
                    await restore.ExecuteAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "RestoreItemPermissionsAsync", new string[]
                  {
                        ex.Message
                  });
            }
        }

        /// <summary>
        /// Finds the target-site user for a numeric source user id and returns the query result, or
        /// null when every attempt throws. Int32.Parse throws on a non-numeric id, which the outer
        /// catch logs.
        /// </summary>
        internal async Task<SPUserQueryResult> QueryMappedDomainAsync(ArchiveListCache archiveList, string sourceUserId)
        {

            SPUserQueryResult userQueryResult = null;

            try
            {
                string userId = "-1";
                // Both user caches are awaited first; the target one is needed only for the final
                // owner fallback.
                var archiveUserInfoList = await archiveList.ParentWeb.SiteUserInfoCache;
                var siteUserInfoList = await TargetList.ParentWeb.Context.SiteUserInfoList;
                // An id missing from the archive cache gives a default pair whose Value is null,
                // and every later step checks for that.
                var user = archiveUserInfoList.ResolvedPrincipals.FirstOrDefault(c => object.Equals(c.Key, Int32.Parse(sourceUserId)));
                // An unresolved source principal is looked up once by name and returned as is,
                // with no mapping or owner fallback.
                if (user.Value != null && user.Value.Type == SPPrincipalType.UnresolvedUser)
                {
                    userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.Name);
                    return userQueryResult;
                }

                // Mapping errors are caught here so that the plain-name and owner fallbacks below
                // still run.
                try
                {
                    if (Client.IsDomainMappingAvailable && user.Value != null)
                    {
                        if (Client.Handler.settings != null)
                        {
                            var mappings = Client.Handler.settings.DomainMapping;

                            // A name without a claim prefix is tried directly first and returned
                            // on success; on failure it goes on to the mapping loop.
                            if (!user.Value.Name.Contains('|'))
                            {
                                userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.Name);
                                if (userQueryResult != null && userQueryResult.Status == SPUserQueryResultStatus.Success)
                                {
                                    return userQueryResult;
                                }
                            }

                            // For a name like "i:0#.w|OLD\jdoe", claim becomes "OLD\jdoe", prefix
                            // "jdoe" (after the first backslash) and domain "OLD" (before the last
                            // backslash). Without a '|' all three stay empty.
                            string claim = string.Empty, prefix = string.Empty, domain = string.Empty;
                            if (user.Value.Name.Contains('|'))
                            {
                                claim = user.Value.Name.Split('|')[1];
                            }
                            if (claim.Contains('\\'))
                            {
                                prefix = claim.Split('\\')[1];
                            }
                            if (claim.Contains('\\'))
                            {
                                domain = claim.Substring(0, claim.LastIndexOf('\\'));
                            }

                            // Each mapping Source may list several domains separated by commas,
                            // compared trimmed and case-insensitively. Every match runs the
                            // queries, so a later match overwrites an earlier result.
                            foreach (var mapping in mappings)
                            {
                                string[] multi = mapping.Source.Split(',');
                                foreach (var value in multi)
                                {
                                    if (string.Equals(value.Trim(), domain.Trim(), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        string mappedDomain = "";
                                        // A Target with a dot forms prefix@Target, otherwise
                                        // Target\prefix; with Target "NEW" and prefix "jdoe" that
                                        // gives "NEW\jdoe".
                                        if (mapping.Target.Contains("."))
                                        {
                                            mappedDomain = prefix + "@" + mapping.Target;
                                        }
                                        else
                                        {
                                            mappedDomain = mapping.Target + "\\" + prefix;
                                        }
                                        userQueryResult = await TargetList.Context.QueryUserIDAsync(mappedDomain);
                                        // Falls back to the bare account name and then the email
                                        // when the mapped name fails.
                                        if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                                        {
                                            userQueryResult = await TargetList.Context.QueryUserIDAsync(prefix);
                                        }
                                        if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                                        {
                                            userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.Email);
                                        }
                                        // Any non-null result sets userId, even one whose status
                                        // is not Success, and that stops the plain-name fallback
                                        // below.
                                        if (userQueryResult != null)
                                        {
                                            userId = userQueryResult.UserId.ToString();
                                        }

                                    }
                                }
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "QueryMappedDomain -inner", new string[]
                      {
                            sourceUserId,
                            ex.Message
                      });
                }

                // Runs when mapping is off, found nothing or threw: tries the source Name, then
                // LoginName, then Email.
                if (user.Value != null && userId == "-1")
                {
                    userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.Name);
                    if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                    {
                        userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.LoginName);
                    }
                    if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                    {
                        userQueryResult = await TargetList.Context.QueryUserIDAsync(user.Value.Email);
                    }
                    if (userQueryResult != null)
                    {
                        userId = userQueryResult.UserId.ToString();
                    }
                }
                // When still unresolved (-1, -2 or empty), the result comes from the current user
                // of the target web's context, looked up in the target site's user list.
                if (userId == "-1" || userId == "-2" || userId == "")
                {
                    int destRestoreOwnerId = -1;
                    // Both authentication branches read the same UserID.
                    if (Client.currentItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.Windows)
                    {
                        destRestoreOwnerId = TargetList.ParentWeb.Context.UserID;
                    }
                    else
                    {
                        destRestoreOwnerId = TargetList.ParentWeb.Context.UserID;
                    }
                    var destOwnerObject = siteUserInfoList.ResolvedPrincipals.FirstOrDefault(c => object.Equals(c.Key, destRestoreOwnerId));
                    userQueryResult = await TargetList.Context.QueryUserIDAsync(destOwnerObject.Value.Name);
                    if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                    {
                        userQueryResult = await TargetList.Context.QueryUserIDAsync(destOwnerObject.Value.LoginName);
                    }
                    if (userQueryResult == null || userQueryResult.Status == SPUserQueryResultStatus.Failed)
                    {
                        userQueryResult = await TargetList.Context.QueryUserIDAsync(destOwnerObject.Value.Email);
                    }

                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "QueryMappedDomain", new string[]
                  {
                    sourceUserId,
                    ex.Message
                  });
            }
            return userQueryResult;
        }
        /// <summary>
        /// Returns the FieldNameMap text for a field, or an empty string when fallBackField is null
        /// or a key is missing. KeyNotFoundException is caught and logged here.
        /// </summary>
        internal async Task<string> GetFallBackFieldValueAsync(string key, ArchiveFieldCache fallBackField)
        {
            string value = string.Empty;

            try
            {
                if (fallBackField != null)
                {
                    // Taxonomy fields first look for an archive field whose display name is this
                    // one plus "_0". When found, its internal name becomes the lookup key and the
                    // text before the first '|' is kept; for "A|B" that is "A".
                    if (fallBackField.FieldType == "TaxonomyFieldType" || fallBackField.FieldType == "TaxonomyFieldTypeMulti")
                    {

                        string fieldDisplayName = fallBackField.DisplayName + "_0";
                        var source = await RestoreList.ArchiveList.Fields;
                        var sourceFields = source.FirstOrDefault(c => string.Equals(c.DisplayName, fieldDisplayName, StringComparison.InvariantCultureIgnoreCase));
                        if (sourceFields != null)
                        {
                            fieldDisplayName = sourceFields.InternalName;
                        }
                        if(FieldNameMap.ContainsKey(fieldDisplayName))
                        {
                          var  value1 = FieldNameMap[fieldDisplayName];
                            if (value1.Contains('|'))
                            {
                                value1 = value1.Split('|')[0];
                            }
                            value = value1;
                        }
                        else
                        {
                            // Used when the "_0" field's key is not in the map; falls back to the
                            // caller's key with the same '|' trimming.
                            var value1 = FieldNameMap[key];
                            if (value1.Contains('|'))
                            {
                                value1 = value1.Split('|')[0];
                            }
                            value = value1;
                        }
                    }
                    else
                    {
                        // Non-taxonomy values are returned whole, including any '|'.
                        value = FieldNameMap[key];
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "GetFallBackFieldValueAsync", new string[]
                  {
                  ex.Message
                  });
            }

            return value;
        }

        /// <summary>
        /// Each call builds a new context that the caller must dispose; ExistsAsync does so with a
        /// using block.
        /// </summary>
        internal ClientContext CreateSiteClientContext()
        {
            return TargetList.ParentWeb.Context.CreateClientContext();
        }

        /// <summary>
        /// True when the target site holds a folder at the server-relative url; loading one that
        /// is not there fails with a ServerException.
        /// </summary>
        internal Task<bool> FolderExistsAsync(string folderUrl)
        {
            // The lambda only ever returns true; false comes from ExistsAsync when the load
            // throws.
            return ExistsAsync(folderUrl, async c => { Folder folder = c.Web.GetFolderByServerRelativeUrl(folderUrl); c.Load(folder); await c.ExecuteQueryAsync(); return true; });
        }

        /// <summary>
        /// True when the target site holds a file at the server-relative url, so it is there to
        /// be replaced.
        /// </summary>
        internal Task<bool> CheckFileLockAsync(string fileUrl)
        {
            return ExistsAsync(fileUrl, async c => { File file = c.Web.GetFileByServerRelativeUrl(fileUrl); c.Load(file); await c.ExecuteQueryAsync(); return true; });
        }

        /// <summary>
        /// A ServerException is swallowed without logging, while any other exception is logged.
        /// Both return false, so false can also mean the check itself failed, not only that the url
        /// is absent.
        /// </summary>
        private async Task<bool> ExistsAsync(string url, Func<ClientContext, Task<bool>> query)
        {
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    return await query(clientContext);
                }
            }
            catch (ServerException)
            {
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "ExistsAsync", url, ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Decodes XML-escaped names and strips every "OData_", so "My_x0020_Field" becomes "My
        /// Field". A key that needs no such change returns null, since the search runs only when
        /// the decoded name differs.
        /// </summary>
        internal async Task<SPFieldCache> GetFieldAsync(string key)
        {
            SPFieldCache fieldCache = null;
            try
            {
                var fieldList = await TargetList.Fields;
                string decodeName = XmlConvert.DecodeName(key);

                var fieldDisplayName = decodeName.Replace("OData_", "");
                if (!string.Equals(key, fieldDisplayName, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Only visible, writable fields match; a hidden or read-only field of the same
                    // display name is passed over.
                    var existingDisplayNameCacheExists = fieldList.FirstOrDefault(c => string.Equals(c.DisplayName, fieldDisplayName, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);
                    if (existingDisplayNameCacheExists == null)
                    {
                        // A second decode handles names that were encoded twice. When it changes
                        // the name, the match is tried on the twice-decoded name.
                        var encodedFieldName = XmlConvert.DecodeName(fieldDisplayName);
                        if (!string.Equals(fieldDisplayName, encodedFieldName, StringComparison.InvariantCultureIgnoreCase))
                        {
                            var existingFieldCacheExists = fieldList.FirstOrDefault(c => string.Equals(c.DisplayName, encodedFieldName, StringComparison.InvariantCultureIgnoreCase) && !c.Hidden && !c.ReadOnlyField);
                            if (existingFieldCacheExists != null)
                            {
                                return existingFieldCacheExists;
                            }
                        }
                    }
                    else
                    {
                        return existingDisplayNameCacheExists;
                    }

                }
            }
            catch(Exception)
            {

            }
            return fieldCache;
        }
        /// <summary>
        /// Reports only whether the text parses as a date; the parsed value is discarded.
        /// </summary>
        internal async Task<bool> IsDateValueAsync(string value)
        {
            DateTime dt;
            try
            {
                if (!String.IsNullOrEmpty(value))
                {

                    // The first parse uses the culture from the LCID of Client.Context's web,
                    // without user overrides; the second uses the current thread culture. Both
                    // read the text as UTC.
                    var temp = await Client.Context.Web.LocaleId;
                    CultureInfo ci = new CultureInfo(temp, false);
                    if (!DateTime.TryParse(value, ci, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out dt) && !DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out dt))
                    {
                        // The invariant-culture Parse throws on bad text, and the catch turns that
                        // into false. Null or empty text also gives false.
                        dt = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
                        if (dt == DateTime.MinValue)
                        {
                            dt = Convert.ToDateTime(value, System.Globalization.CultureInfo.InvariantCulture);
                        }
                    }
                }
                else
                {
                    dt = DateTime.MinValue;
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Being async void, callers cannot await it, so the log write and counter updates may
        /// finish after the caller moves on. Any exception is caught and logged here.
        /// </summary>
        internal async void UpdateRestoreStatusAsync(FileSystemInfoCache fileSystemInfoCache, RestoreStatus status, RestoreItemType type, string fileUrl)
        {
            try
            {
                // Builds an absolute url from the server-relative fileUrl, and falls back to the
                // parent web url plus fileUrl when that comes back empty.
                var actualFileUrl = RelativeUrl(fileUrl);

                if (string.IsNullOrEmpty(actualFileUrl))
                {
                    actualFileUrl = TargetList.ParentWeb.Url + fileUrl;
                }
                RestoreLogEntry report = new RestoreLogEntry
                {
                    Name = fileSystemInfoCache.FullName,
                    TargetUrl = actualFileUrl,
                    Modified = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                    Size = fileSystemInfoCache.Length,
                    UIVersionString = fileSystemInfoCache.ArchiveEntity.IsMajorVersion == false ? fileSystemInfoCache.ArchiveEntity.MinorVersion.ToString() : fileSystemInfoCache.ArchiveEntity.MajorVersion.ToString(),
                    Remarks = type.ToString() + " restored successfully.",
                    ActionResult = (int)status,
                    Status = "Done"
                };

                // Only Done, Failed and Ignored write a log entry; any other status writes nothing
                // and counts nothing.
                if (status == RestoreStatus.Done)
                {
                    await Client.WriteItemLogAsync(report);
                    // In a document library, a folder counts as a folder and an item, a
                    // latest-version file as a file and an item, and an older version only as a
                    // version. Length is added to the size counter in every case.
                    if (fileSystemInfoCache.ContainingList.BaseType == SPBaseType.DocumentLibrary)
                    {
                        if(fileSystemInfoCache.IsDirectory)
                        {
                            Interlocked.Increment(ref Client.Handler.RestoreStats.LibraryFoldersRestoredCount);
                            Interlocked.Increment(ref Client.Handler.RestoreStats.LibraryItemsRestoredCount);
                        }
                        else
                        {
                            if (fileSystemInfoCache.IsLatestVersion)
                            {
                                Interlocked.Increment(ref Client.Handler.RestoreStats.LibraryFilesRestoredCount);
                                Interlocked.Increment(ref Client.Handler.RestoreStats.LibraryItemsRestoredCount);
                            }
                            else
                            {
                                Interlocked.Increment(ref Client.Handler.RestoreStats.LibraryFileVersionsRestoredCount);
                            }
                        }
                        Interlocked.Add(ref Client.Handler.RestoreStats.SizeRestoredInKBCount, fileSystemInfoCache.Length);
                    }
                    else
                    {
                        // In other lists, a folder adds folder, item and size, a latest-version
                        // item adds only the item count, and older versions add nothing.
                        if (fileSystemInfoCache.IsDirectory)
                        {
                            Interlocked.Increment(ref Client.Handler.RestoreStats.ListFoldersRestoredCount);
                            Interlocked.Increment(ref Client.Handler.RestoreStats.ListItemsRestoredCount);
                            Interlocked.Add(ref Client.Handler.RestoreStats.SizeRestoredInKBCount, fileSystemInfoCache.Length);
                        }
                        else if (fileSystemInfoCache.IsLatestVersion)
                        {
                            Interlocked.Increment(ref Client.Handler.RestoreStats.ListItemsRestoredCount);
                        }
                    }

                }
                else if (status == RestoreStatus.Failed)
                {
                    // Failures raise the shared error count before the log write; Ignored entries
                    // count nothing.
                    report.Status = "Failed";
                    report.Remarks = type.ToString() + " restore failed.";
                    Interlocked.Increment(ref Client.Handler.RestoreStats.ErrorCount);
                    await Client.WriteItemLogAsync(report);
                }
                else if (status == RestoreStatus.Ignored)
                {
                    report.Status = "Ignored";
                    report.Remarks = type.ToString() + " already exists.";
                    await Client.WriteItemLogAsync(report);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPItemRestore", "UpdateRestoreStatus", new string[]
                   {
                    ex.Message
                       });
            }
        }
        /// <summary>
        /// Gives an absolute url, not a relative one. With a site url ending in /sites/a and
        /// ServerRelativeUrl "/sites/a", that suffix is removed to leave scheme and host, and url
        /// is appended. A root site ("/") uses its url unchanged.
        /// </summary>
        private string RelativeUrl(string url)
        {
            string targetUrl = string.Empty;
            try
            {
                if (this.TargetList.ParentWeb.Context.Site != null && !string.IsNullOrEmpty(this.TargetList.ParentWeb.Context.Site.Url))
                {
                    if (this.TargetList.ParentWeb.Context.Site.ServerRelativeUrl != "/")
                    {
                        // Replace removes every occurrence of the server-relative path in the site
                        // url, not only the trailing one.
                        targetUrl = this.TargetList.ParentWeb.Context.Site.Url.Replace(this.TargetList.ParentWeb.Context.Site.ServerRelativeUrl, "");
                    }
                    else
                    {
                        targetUrl = this.TargetList.ParentWeb.Context.Site.Url;
                    }
                    targetUrl = targetUrl + url;
                }
            }
            catch (Exception)
            {
                // No site, an empty site url or an error all give an empty string, which
                // UpdateRestoreStatusAsync replaces with its own fallback.
                targetUrl = string.Empty;
            }
            return targetUrl;
        }

        #endregion
    }
}
