/*
 * Saves SharePoint web, list, item, user and group data from a client context into local archive
 * files, as a base class for the concrete archivers. Each helper builds its content and writes it
 * through the shared FileSystemHandler. That content is XML fetched over SOAP or REST, a
 * serialized permission or metadata model, or a downloaded image. WriteTextFileAsync is the common
 * sink for raw XML text. The user and group helpers set Client2.ArchiveStats.statusMessage for
 * each group so the client can show progress. Errors are caught and sent to ErrorLogger instead of
 * being thrown, so a caller moves on to the next object; only DownloadImageAsync lets a
 * file-creation failure reach the caller.
 */
#region

using System;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Core.FileSystem;
using Diagnostics2;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.UserGroupManagement;

#endregion

namespace Core.Archive
{
    public abstract class SPObjectArchiveBase
    {
        #region Standard properties

        /// <summary>
        /// Set from the jobQueueExecId constructor argument and passed as the first argument of
        /// most ErrorLogger calls; the three user and group helpers log with Guid.Empty instead.
        /// </summary>
        protected readonly Guid ObjectId;

        /// <summary>
        /// Holds the transactionId constructor argument and is added to error log entries so a
        /// failure can be matched to its run.
        /// </summary>
        protected readonly string ObjectName;

        /// <summary>
        /// FileSystem Handler
        /// </summary>
        protected readonly FileSystemHandler FileHandler;

        /// <summary>
        /// Shared with the caller; the group loops write their progress text into its
        /// ArchiveStats.statusMessage.
        /// </summary>
        protected ArchiveClient Client2;

        #endregion

        #region Constructor

        protected SPObjectArchiveBase(ArchiveClient client, Guid jobQueueExecId, string transactionId)
        {
            Client2 = client;
            ObjectId = jobQueueExecId;
            ObjectName = transactionId;
            // Each instance gets its own handler, and every file these helpers create goes through
            // it; only the File.Exists checks call System.IO directly.
            FileHandler = FileSystemHandler.CreateHandler();
        }
        #endregion

        #region Helper methods

        /// <summary>
        /// The target file is created before the request is sent, so if the response is null or
        /// unsuccessful nothing is copied into the file that already exists.
        /// </summary>
        protected async Task DownloadImageAsync(string filePath, string imageUrl)
        {
            try
            {
                using (var file = FileHandler.CreateFile(filePath))
                {
                    try
                    {
                        // ResponseHeadersRead returns as soon as headers arrive, so the body is
                        // streamed into the file by CopyToAsync rather than buffered whole in
                        // memory.
                        using (
                            var response =
                                await
                                    SPClaimsContext.CurrentContext.DownloadFileContentAsync(imageUrl, imageUrl,
                                        HttpCompletionOption.ResponseHeadersRead, System.Threading.CancellationToken.None)
                            )
                        {
                            if (response != null && response.IsSuccessStatusCode)
                                await response.Content.CopyToAsync(file);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Download and copy errors are logged here and swallowed, and the created
                        // file stays in place.
                        ErrorLogger.Instance().WriteError(ObjectId, "DownLoadListImage", "WriteFileAsync", ObjectName, ex.Message);
                    }
                }
            }
            catch (Exception)
            {
                // The bare throw keeps the original stack trace, so errors from CreateFile or from
                // disposing the file reach the caller.
                throw;
            }
        }

        /// <summary>
        /// SOAP path: writes Users.xml first, then one Group_NNNNNNNN.xml per group member list,
        /// and Groups.xml last, all into the folder given by filePath.
        /// </summary>
        internal async Task WriteSiteUserInfoUsingSoapAsync(SPWebCache webCache, string filePath)
        {
            try
            {
                // Trimming the trailing slash keeps the service path from doubling the slash, so
                // "site/" becomes "site/_vti_bin/usergroup.asmx".
                using (var userGroup = new UserGroup(webCache.Context) { Url = webCache.Url.TrimEnd('/') + "/_vti_bin/usergroup.asmx" })
                {
                    var users = await UserGroupsHelper.GetAllUserCollectionFromSiteAsync(userGroup);
                    await WriteTextFileAsync(Path.Combine(filePath, "Users.xml"), users.OuterXml);

                    var siteGroups = await UserGroupsHelper.GetAllGroupCollectionFromSiteAsync(userGroup);

                    // Each group element is reloaded into its own XmlDocument so that its document
                    // element can be walked as a standalone tree.
                    foreach (XmlElement group in siteGroups.ChildNodes)
                    {
                        var doc = new XmlDocument();
                        doc.LoadXml(group.OuterXml);
                        var groupsInfo = doc.DocumentElement;
                        // Declared outside the inner loop, so an inner element that lacks a Name
                        // or ID attribute reuses the value from the previous element of the same
                        // group.
                        var groupName = string.Empty;
                        var groupId = 0;
                        if (groupsInfo != null)
                            foreach (XmlElement groupDetails in groupsInfo)
                            {
                                if (groupDetails.Attributes["Name"] != null)
                                    groupName = groupDetails.Attributes["Name"].Value;
                                if (groupDetails.Attributes["ID"] != null)
                                    int.TryParse(groupDetails.Attributes["ID"].Value, out groupId);
                                Client2.ArchiveStats.statusMessage = $"Archiving '{groupName}'...";
                                var groupUsers = await UserGroupsHelper.GetAllUserCollectionFromGroupAsync(userGroup, groupName);
                                // The 00000000 format pads the integer to eight digits, so ID 42
                                // gives Group_00000042.xml.
                                var groupFileName = $"Group_{groupId:00000000}.xml";
                                await WriteTextFileAsync(Path.Combine(filePath, groupFileName), groupUsers.OuterXml);
                            }
                    }
                    await WriteTextFileAsync(Path.Combine(filePath, "Groups.xml"), siteGroups.OuterXml);
                }
            }
            catch (Exception ex)
            {
                // Any failure ends the whole method, so the remaining groups and Groups.xml are
                // not written.
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPListArchive", "WriteSiteUserInfoFileUsingSoapAsync", ex.Message);
            }
        }

        /// <summary>
        /// REST path: saves the full site group feed as SiteGroups.xml, then fetches and saves the
        /// user feed of each group found in it.
        /// </summary>
        internal async Task WriteSiteGroupsRestAsync(SPClaimsContext context, string filepath)
        {
            try
            {
                var endpoint = context.Web.ServerRelativeUrl.TrimEnd('/') + "/_api/web/Sitegroups";
                var xpath = await context.GetDocumentAsyncWithRetry(endpoint);
                var navigator = xpath.CreateNavigator();
                await WriteTextFileAsync(Path.Combine(filepath, "SiteGroups.xml"), navigator.OuterXml);
                // The m: and d: prefixes resolve through SPClaimsContext.DefaultNamespaces; every
                // m:properties node in the feed is treated as one group.
                var propertyIterator = navigator.Select("//m:properties", SPClaimsContext.DefaultNamespaces);

                foreach (XPathNavigator xPathNavigator in propertyIterator)
                {
                    // Value is a string, so the 00000000 format used in the file name below does
                    // not pad it: Id 5 gives SiteGroup_5.xml.
                    var groupId = xPathNavigator.SelectSingleNode("d:Id", SPClaimsContext.DefaultNamespaces).Value;
                    var groupTitle = xPathNavigator.SelectSingleNode("d:Title", SPClaimsContext.DefaultNamespaces).Value;
                    // With Id 5 this yields ".../_api/web/Sitegroups(5)/users" under the web's
                    // server-relative URL.
                    var groupUsersEndpoint = string.Format(context.Web.ServerRelativeUrl.TrimEnd('/') + "/_api/web/Sitegroups({0})/users", groupId);
                    var groupUsersDocument = await context.GetDocumentAsyncWithRetry(groupUsersEndpoint);
                    var groupUsersDocumentNavigator = groupUsersDocument.CreateNavigator();
                    var siteGroupFileName = $"SiteGroup_{groupId:00000000}.xml";
                    Client2.ArchiveStats.statusMessage = $"Archiving '{groupTitle}'...";
                    await WriteTextFileAsync(Path.Combine(filepath, siteGroupFileName), groupUsersDocumentNavigator.OuterXml);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPListArchive", "WriteSiteGroupsFileUsingRestAsync", ex.Message);
            }
        }

        /// <summary>
        /// Pages through SiteUserInfoList 100 items at a time through $top=100 and writes each page
        /// to its own numbered file until no next-page link remains.
        /// </summary>
        internal async Task WriteSiteUserInfoUsingRestAsync(SPClaimsContext context, string filePath)
        {

            try
            {
                var pageNumber = 0;
                var endpoint = context.Web.ServerRelativeUrl.TrimEnd('/') + "/_api/web/SiteUserInfoList/items?$top=100";
                while (!string.IsNullOrWhiteSpace(endpoint))
                {
                    var xpath = await context.GetDocumentAsyncWithRetry(endpoint);
                    var xpathNavigator = xpath.CreateNavigator();
                    xpathNavigator.Select("//m:properties", SPClaimsContext.DefaultNamespaces);
                    // Pre-increment makes the first page SiteUserInfoList_00000001.xml, the second
                    // 00000002, and so on.
                    var fileName = $"SiteUserInfoList_{++pageNumber:00000000}.xml";
                    await WriteTextFileAsync(Path.Combine(filePath, fileName), xpathNavigator.OuterXml);
                    // The next URL is read from the href attribute of the root element's last
                    // child. GetAttribute returns an empty string when that attribute is absent,
                    // and the while condition then ends the loop.
                    endpoint = xpathNavigator.SelectSingleNode("/*/*[last()]", SPClaimsContext.DefaultNamespaces).GetAttribute("href", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPListArchive", "WriteSiteUserInfoFileUsingRestAsync", ex.Message);
            }
        }

        /// <summary>
        /// Writes permissions.xml for the web from its role assignments, mapping each role's
        /// MemberLoginName into the Name field.
        /// </summary>
        internal async Task WriteWebRolePermissionsAsync(SPWebCache webCache, string webConfigFolderPath)
        {
            try
            {
                var permissionsFileName = Path.Combine(webConfigFolderPath, "permissions.xml");
                // permissions.xml is written only for webs with their own permissions; a web that
                // inherits gets no file.
                if (await webCache.HasUniquePermissions)
                {
                    var sourcePermissions = await webCache.Roles;
                    var metadata = new Models.PermissionSettings();
                    foreach (var sourcePermission in sourcePermissions)
                        metadata.Roles.Add(new Models.SourcePermission
                        {
                            Description = sourcePermission.Description,
                            Hidden = sourcePermission.Hidden,
                            Id = sourcePermission.Id,
                            Name = sourcePermission.MemberLoginName,
                            Title = sourcePermission.Title,
                            Type = sourcePermission.Type,
                            PrincipalType = sourcePermission.PrincipalType,
                            PrincipalID = sourcePermission.PrincipalID,
                            PermissionKinds = sourcePermission.PermissionKinds
                        });
                    // An existing permissions.xml is never overwritten, so a rerun into the same
                    // folder keeps the first content written.
                    if (File.Exists(permissionsFileName) == false)
                        await Core.Utilities.XmlSerializationManager<Models.PermissionSettings>.SerializeAsync(metadata, permissionsFileName);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(ObjectId, "SPObjectArchiveBase",
                    "WriteWebRoleDefinitionUsingCsomAsync", ObjectName, ex.Message);
            }
        }

        /// <summary>
        /// Unlike the web and list versions, this runs whether or not the item has unique
        /// permissions, so every item processed gets a .permissions file.
        /// </summary>
        internal async Task WriteListItemPermissionsAsync(SPItemCache itemCache,
            string itemFolderPath)
        {
            try
            {
                var itemId = string.Empty;
                // Document library items are named by their Name; other items by their ID padded
                // to eight digits, so ID "7" gives 00000007.permissions. A non-numeric ID makes
                // int.Parse throw, and the catch below logs it.
                if (itemCache.ContainingList.BaseType == SPBaseType.DocumentLibrary)
                    itemId = await itemCache.Name;
                else
                    itemId = string.Format("{0:00000000}", int.Parse(itemCache.ID));

                var fileName = $"{itemId}.permissions";

                var permissionsFileName = Path.Combine(itemFolderPath, fileName);
                var sourcePermissions = await itemCache.Roles;

                var metadata = new Models.PermissionSettings();

                // Copies the role's Name property, where the web and list versions copy
                // MemberLoginName.
                foreach (var sourcePermission in sourcePermissions)
                    metadata.Roles.Add(new Models.SourcePermission
                    {
                        Description = sourcePermission.Description,
                        Hidden = sourcePermission.Hidden,
                        Id = sourcePermission.Id,
                        Name = sourcePermission.Name,
                        Title = sourcePermission.Title,
                        PrincipalType = sourcePermission.PrincipalType,
                        Type = sourcePermission.Type,
                        PrincipalID = sourcePermission.PrincipalID,
                        PermissionKinds = sourcePermission.PermissionKinds
                    });
                // As with the other permission files, an existing file is left untouched.
                if (File.Exists(permissionsFileName) == false)
                    await Core.Utilities.XmlSerializationManager<Models.PermissionSettings>.SerializeAsync(metadata, permissionsFileName);
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(ObjectId, "SPObjectArchiveBase",
                    "WriteListItemRoleDefinitionUsingRestAsync", ObjectName, ex.Message);
            }
        }

        /// <summary>
        /// Same mapping as the web version, but the path is built only for lists whose permissions
        /// are unique, and the file lands in the list's config folder.
        /// </summary>
        internal async Task WriteListRolePermissionsAsync(SPListCache listCache,
            string listConfigFolderPath)
        {
            try
            {
                // As with webs, only lists that break inheritance get a permissions.xml.
                if (await listCache.HasUniquePermissions)
                {
                    var permissionsFileName = Path.Combine(listConfigFolderPath, "permissions.xml");
                    var sourcePermissions = await listCache.Roles;
                    var metadata = new Models.PermissionSettings();
                    foreach (var sourcePermission in sourcePermissions)
                        metadata.Roles.Add(new Models.SourcePermission
                        {
                            Description = sourcePermission.Description,
                            Hidden = sourcePermission.Hidden,
                            Id = sourcePermission.Id,
                            Name = sourcePermission.MemberLoginName,
                            PrincipalType = sourcePermission.PrincipalType,
                            Title = sourcePermission.Title,
                            Type = sourcePermission.Type,
                            PrincipalID = sourcePermission.PrincipalID,
                            PermissionKinds = sourcePermission.PermissionKinds
                        });
                    if (File.Exists(permissionsFileName) == false)
                        await Core.Utilities.XmlSerializationManager<Models.PermissionSettings>.SerializeAsync(metadata, permissionsFileName);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(ObjectId, "SPObjectArchiveBase",
                    "WriteWebRoleDefinitionUsingCsomAsync", ObjectName, ex.Message);
            }
        }

        /// <summary>
        /// Write failures are logged rather than thrown, so the XML export methods above continue
        /// with their next file even if one write fails.
        /// </summary>
        protected async Task WriteTextFileAsync(string filePath, string content)
        {
            try
            {
                using (var file = FileHandler.CreateFile(filePath))
                {
                    using (var writer = new StreamWriter(file))
                    {
                        await writer.WriteAsync(content);
                        // Flushing before Close makes sure the buffered text reaches the stream.
                        // Close also closes the file stream, and the outer using disposing it
                        // again is allowed.
                        await writer.FlushAsync();
                        writer.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance()
                    .WriteError(ObjectId, "SPObjectArchiveBase", "WriteFileAsync", ObjectName, ex.Message);
            }
        }

        /// <summary>
        /// The engine version is fixed at "1.0". The server version comes from the context.
        /// </summary>
        protected async Task WriteWebMetadataAsync(SPWebCache web, string filePath)
        {
            try
            {
                //Metadata settings.
                var metadata = new Models.WebMetadataSettings()
                {
                    ArchiveEngineVersion = "1.0",
                    ID = web.ID.ToString(),
                    Title = web.Title,
                    Url = web.Url,
                    ServerRelativeUrl = web.ServerRelativeUrl,
                    ServerVersion = web.Context.FullVersion
                };

                // Only Rest and Soap handler types set ServerProtocolName; any other type saves
                // the metadata without it.
                if (web.Context.ApiHandlerType == WebApiHandlerType.Rest)
                    metadata.ServerProtocolName = "Rest";
                else if (web.Context.ApiHandlerType == WebApiHandlerType.Soap)
                    metadata.ServerProtocolName = "Soap";

                await metadata.SaveAsync(filePath);
            }
            catch (Exception ex)
            {
                // Unlike the other helpers, this passes its details as a string array, tagged
                // "Web" so the entry shows which metadata writer failed.
                ErrorLogger.Instance().WriteError(ObjectId, "SPObjectArchiveBase", "WriteMetadataFileAsync", new string[] { "Web", ObjectName, ex.Message });
            }
        }

        /// <summary>
        /// Records the list's ID, title, server-relative URL, base template and locale. The locale
        /// source depends on whether the context uses REST or SOAP.
        /// </summary>
        protected async Task WriteListMetadataAsync(SPListCache listCache, string filePath)
        {
            try
            {
                //Metadata settings.
                var metadata = new Models.ListMetadataSettings()
                {
                    ID = listCache.ID.ToString(),
                    Title = listCache.Title
                };

                metadata.ServerRelativeUrl = await listCache.ServerRelativeUrl;

                var baseTemplateType = await listCache.BaseTemplate;
                // The base template is stored as its integer enum value.
                metadata.BaseTemplate = (int)baseTemplateType;

                if (listCache.Context.ApiHandlerType == WebApiHandlerType.Rest)
                {
                    metadata.ServerProtocolName = "Rest";
                    // Over REST the locale comes from the parent web rather than from the list
                    // itself.
                    metadata.LocaleID = await listCache.ParentWeb.LocaleId;
                }
                else if (listCache.Context.ApiHandlerType == WebApiHandlerType.Soap)
                {
                    metadata.ServerProtocolName = "Soap";
                    var schemaXml = await listCache.SchemaXml;
                    var schemaDoc = new XmlDocument();
                    schemaDoc.LoadXml(schemaXml);
                    // The locale is taken positionally from the second child of RegionalSettings
                    // in the list schema. If that text is not a number or is outside the Int16
                    // range, Convert.ToInt16 throws, and nothing is saved.
                    var localeIdString = schemaDoc.DocumentElement["RegionalSettings"].ChildNodes[1].InnerText;
                    metadata.LocaleID = Convert.ToInt16(localeIdString);
                }

                // Any exception before this point skips the save entirely, so no partial metadata
                // file is written by this method.
                await metadata.SaveAsync(filePath);
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(ObjectId, "SPObjectArchiveBase", "WriteMetadataFileAsync", new string[] { "List", ObjectName, ex.Message });
            }
        }
        #endregion


    }
}
