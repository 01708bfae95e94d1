/*
 * Restores archived SharePoint permissions onto a target web, list or list item through the client
 * object model. The constructor chosen fixes the scope, and ExecuteAsync first loads the archive
 * site's principal map and then runs the matching restore path. Each path checks that the archived
 * permission file exists, breaks role inheritance on the target object in one ClientContext, and
 * then reads the file's PermissionSettings and Role entries. For each role it maps the archived
 * principal id to a target principal through ResolveUserAsync, which tries a direct lookup, domain
 * mapping and finally the target context's own account, and then adds a role assignment for the
 * named role definition. The list path also rebuilds SharePoint groups it cannot map, with their
 * archived members, through CreateGroupAsync. Errors are written to ErrorLogger and never
 * rethrown, and each role is handled in its own ClientContext.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Pelvera.SharePoint.Core;
using Microsoft.SharePoint.Client;
using Core.Archive;
using Core.FileSystem;
using Core.Restore;
using Core.Restore.Models;
using Diagnostics2;

namespace ContentTypeRestore
{
    /// <summary>
    /// Holds one restore scope per instance: the item scope when m_archiveItem is set, otherwise
    /// the list scope when m_archiveList is set, otherwise the web scope. Create one instance per
    /// object whose permissions are restored, then await ExecuteAsync once.
    /// </summary>
    class PermissionsRestorer
    {
        /// <summary>
        /// Supplies a fresh ClientContext for every remote step, the domain-mapping settings used
        /// by ResolveUserAsync, and the fallback context for TargetContext in web scope.
        /// </summary>
        readonly RestoreClient m_client;

        /// <summary>
        /// Archive web whose folder holds permissions.xml and the SiteGroup_ files, and whose
        /// SiteUserInfoCache maps archived principal ids to names, logins and emails in
        /// ResolveUserAsync.
        /// </summary>
        ArchiveWebCache m_archiveWeb;
        /// <summary>
        /// Archive list for list and item scope. While it is null, ExecuteAsync takes the web path.
        /// </summary>
        ArchiveListCache m_archiveList;
        /// <summary>
        /// Holds the target list passed to the list or item constructor. Its Context, when present,
        /// is the one TargetContext uses for principal lookups.
        /// </summary>
        readonly SPListCache m_sourceList;
        /// <summary>
        /// Set only by the item constructor. When non-null, ExecuteAsync restores item permissions
        /// and ignores the list and web fields for dispatch.
        /// </summary>
        readonly SPItemRestore m_archiveItem;
        /// <summary>
        /// Starts as an empty dictionary. GetArchiveSiteUserInfoCache replaces the reference with
        /// the archive site's ResolvedPrincipals, keyed by archived principal id.
        /// </summary>
        internal ConcurrentDictionary<int, SPPrincipalCache> PrincipalCache = new ConcurrentDictionary<int, SPPrincipalCache>();

        /// <summary>
        /// The target site's context for principal lookups. Web scope has no target list, so it
        /// uses the restore client's context.
        /// </summary>
        SPClaimsContext TargetContext => m_sourceList?.Context ?? m_client.Context;

        /// <summary>
        /// Web scope. m_archiveList and m_sourceList stay null, so ExecuteAsync restores web
        /// permissions and TargetContext falls back to the restore client's context.
        /// </summary>
        public PermissionsRestorer(RestoreClient client, ArchiveWebCache archiveWeb)
        {
            m_client = client;
            m_archiveWeb = archiveWeb;
        }

        /// <summary>
        /// List scope. The archive web is taken from the list's ParentWeb so that principal
        /// resolution and group recreation can read the site-level archive data.
        /// </summary>
        public PermissionsRestorer(RestoreClient client, ArchiveListCache archiveList, SPListCache targetList)
        {
            m_client = client;
            m_archiveWeb = archiveList.ParentWeb;
            m_archiveList = archiveList;
            m_sourceList = targetList;
        }

        /// <summary>
        /// Item scope. The archive list and web are filled from the item's FileInfoCache only when
        /// those links exist, so m_archiveWeb can stay null here. GetArchiveSiteUserInfoCache later
        /// re-reads the list and web from the same FileInfoCache.
        /// </summary>
        public PermissionsRestorer(RestoreClient client, SPItemRestore archiveItem)
        {
            m_client = client;
            m_archiveItem = archiveItem;
            m_sourceList = archiveItem.TargetList;
            if ((archiveItem.FileInfoCache != null) && (archiveItem.FileInfoCache.ContainingList != null))
            {
                m_archiveList = archiveItem.FileInfoCache.ContainingList;
                if (archiveItem.FileInfoCache.ContainingList.ParentWeb != null)
                {
                    m_archiveWeb = archiveItem.FileInfoCache.ContainingList.ParentWeb;
                }
            }
        }

        /// <summary>
        /// Loads the archive principal map before any restore path runs. Item scope takes priority
        /// over list scope, which takes priority over web scope.
        /// </summary>
        internal async Task ExecuteAsync()
        {
            try
            {
                // Errors here are logged inside the call and the restore still goes ahead, leaving
                // PrincipalCache at its earlier value.
                await GetArchiveSiteUserInfoCache();
                if (m_archiveItem != null)
                    await RestoreItemPermissionsAsync();
                else
                {
                    if (m_archiveList == null)
                        await RestoreWebPermissionsAsync(m_archiveWeb);
                    else
                        await RestoreListPermissionsAsync(m_archiveList);
                }
                
            }
            catch (Exception ex)
            {
                // Catches whatever escapes the path methods, which log their own errors, and
                // writes it under ExecuteAsync. The caller never sees an exception from this
                // method.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "ExecuteAsync", ex.Message);
            }
        }


        /// <summary>
        /// Gives the target web unique permissions and then re-adds the archived role assignments.
        /// When the archive web folder has no permissions.xml, nothing on the target changes,
        /// inheritance included.
        /// </summary>
        private async Task RestoreWebPermissionsAsync(ArchiveWebCache archiveWeb)
        {
            try
            {
                string restoreFile = System.IO.Path.Combine(archiveWeb.ElementFolderPath, "permissions.xml");
                if (FileSystemHandler.CreateHandler().CheckFileExists(restoreFile))
                {
                    // Inheritance is broken in its own context, which is disposed before
                    // PermissionRequestAsync opens per-role contexts. This way the web already has
                    // a unique scope when role assignments are added.
                    using (ClientContext ctx = m_client.CreateClientContext())
                    {
                        Web web = ctx.Web;
                        ctx.Load(web);
                        await ctx.ExecuteQueryAsync();
                        // The first argument false means inherited role assignments are not copied
                        // into the new scope. The second argument true clears unique permissions
                        // on child scopes, unlike the list and item paths, which pass false and
                        // leave child scopes as they are.
                        web.BreakRoleInheritance(false, true);
                        ctx.Load(web);
                        // Sending the query is what commits the queued BreakRoleInheritance call.
                        // The Load only refreshes the web.
                        await ctx.ExecuteQueryAsync();
                    }

                    await PermissionRequestAsync(archiveWeb);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreWebPermissionsAsync", archiveWeb.Title, archiveWeb.ElementContentFolderPath, ex.Message);
            }
        }

        /// <summary>
        /// List counterpart of RestoreWebPermissionsAsync. The target list is the one on the
        /// restore client's web whose title equals the archived list's title, so a renamed target
        /// list is not found and the error is logged.
        /// </summary>
        private async Task RestoreListPermissionsAsync(ArchiveListCache archiveList)
        {
            try
            {
               
                string restoreFile = System.IO.Path.Combine(archiveList.ElementFolderPath, "permissions.xml");
                if (FileSystemHandler.CreateHandler().CheckFileExists(restoreFile))
                {
                    using (ClientContext ctx = m_client.CreateClientContext())
                    {
                        Web web = ctx.Web;
                        ctx.Load(web);
                        await ctx.ExecuteQueryAsync();
                        List sourceList = web.Lists.GetByTitle(archiveList.Title);
                        ctx.Load(sourceList);
                        await ctx.ExecuteQueryAsync();
                        // Copies no inherited assignments and leaves child scopes untouched. Only
                        // the role assignments read from the archive are then added.
                        sourceList.BreakRoleInheritance(false, false);
                        ctx.Load(sourceList);
                        await ctx.ExecuteQueryAsync();
                    }

                    // Runs after the breaking context is disposed, so the list is already unique
                    // when assignments are added.
                    await RestoreListRoleDefinitionsAsync(archiveList);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreListPermissionsAsync", archiveList.Title, archiveList.ElementContentFolderPath,  ex.Message);
            }
        }

        /// <summary>
        /// The item's permission file sits beside the archived item file and is named after the
        /// archive entity without ".metadata", with ".permissions" appended: "a.docx.permissions",
        /// or "00000015.permissions" for the list item "00000015.metadata".
        /// </summary>
        private async Task RestoreItemPermissionsAsync()
        {
            try
            {
               
                // Because Replace removes every ".metadata" occurrence, an entity named
                // "notes.metadata.txt" maps to "notes.txt.permissions" in the item's own folder.
                string itemFolder = Path.GetDirectoryName(m_archiveItem.FileInfoCache.FullName);
                string restoreFile = System.IO.Path.Combine(itemFolder, m_archiveItem.FileInfoCache.ArchiveEntity.Name.Replace(".metadata", "") + ".permissions");
                if (FileSystemHandler.CreateHandler().CheckFileExists(restoreFile))
                {
                    using (ClientContext ctx = m_client.CreateClientContext())
                    {
                        Web web = ctx.Web;
                        ctx.Load(web);
                        await ctx.ExecuteQueryAsync();
                        // Finds the list by the archived containing list's title on the restore
                        // client's web, then finds the item by the id stored in SyncState.
                        List sourceList = web.Lists.GetByTitle(m_archiveItem.FileInfoCache.ContainingList.Title);
                        ctx.Load(sourceList);
                        await ctx.ExecuteQueryAsync();
                        ListItem sourceItem = sourceList.GetItemById(m_archiveItem.SyncState);
                        ctx.Load(sourceItem);
                        await ctx.ExecuteQueryAsync();

                        // Breaks the item's inheritance without copying the list's assignments and
                        // without clearing child scopes.
                        sourceItem.BreakRoleInheritance(false, false);
                        sourceItem.Context.Load(sourceItem);
                        // sourceItem.Context is the same ClientContext as ctx, so this commits the
                        // break in the context that is about to be disposed.
                        await sourceItem.Context.ExecuteQueryAsync();
                      
                    }
                  
                    // Uses the same FileInfoCache as the path above, so the role pass reads the
                    // file whose existence was just checked.
                    await RestoreItemRoleDefinitionsAsync(m_archiveItem.FileInfoCache);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreItemPermissionsAsync", ex.Message);
            }
        }

        


        /// <summary>
        /// Reads the web's permissions.xml and adds one role assignment on the target web for each
        /// Role element whose principal can be mapped. A missing file, an unmapped principal or a
        /// failed user lookup skips that role, and other failures are logged per role or per node.
        /// </summary>
        private async Task PermissionRequestAsync(ArchiveWebCache archiveWeb)
        {
            try
            {
                string permissionsFilePath = System.IO.Path.Combine(archiveWeb.ElementFolderPath, "permissions.xml");
                // The file is opened through the traversor's file cache rather than a path, so
                // existence is checked a second time here before reading.
                FileSystemTraversor oTraverser = FileSystemTraversorFactory
                    .CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                FileSystemInfoCache oInfoCache = oTraverser.CreateFileCache(permissionsFilePath);
                if (oInfoCache.Exists)
                {
                    using (FileStream stream = oInfoCache.OpenRead())
                    {
                        // princId is declared outside the loops so that the catch handlers below
                        // can log the principal being processed. After resolution it holds the
                        // target id rather than the archived one.
                        string roleName = string.Empty;
                        string princName = string.Empty;
                        string princId = string.Empty;
                        string hidden = string.Empty;
                        string desc = string.Empty;
                        string type = string.Empty;
                        string permissionMask = string.Empty;
                        string permissionKinds = string.Empty;
                        XPathDocument doc = new XPathDocument(stream);
                        XPathNavigator nav = doc.CreateNavigator();
                        // An unprefixed name in an XPath 1.0 step matches only elements with no
                        // namespace, whatever default namespace the manager holds. All
                        // PermissionSettings elements at any depth are visited.
                        XPathNodeIterator iter = nav.Select("//PermissionSettings", SPClaimsContext.DefaultNamespaces);
                        while (iter.MoveNext())
                        {
                            try
                            {
                                XPathNavigator node = iter.Current;
                                XmlDocument xmlDoc = new XmlDocument();
                                // Each node is reloaded as its own XmlDocument, so the Role search
                                // below stays inside the current PermissionSettings element.
                                xmlDoc.LoadXml(node.OuterXml);
                                XmlNodeList roles = xmlDoc.DocumentElement.GetElementsByTagName("Role");
                                foreach (XmlElement elem in roles)
                                {
                                    string id = elem.GetAttribute("Id", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    // Name is the role definition name looked up on the target
                                    // web. PrincipalID is the archived principal id passed to
                                    // ResolveUserAsync.
                                    roleName = elem.GetAttribute("Name", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    string title = elem.GetAttribute("Title", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    princId = elem.GetAttribute("PrincipalID", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    hidden = elem.GetAttribute("Hidden", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    desc = elem.GetAttribute("Description", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    type = elem.GetAttribute("Type", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionMask = elem.GetAttribute("PermissionMask", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionKinds = elem.GetAttribute("PermissionKinds", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    // ResolveUserAsync parses the id as an int. A non-numeric id
                                    // makes it log the error and return null, which skips this
                                    // role.
                                    var resolvedIdResult = await ResolveUserAsync(princId);
                                    // NotFound can come from the group path of ResolveUserAsync,
                                    // which returns the name lookup without falling back to the
                                    // restoring account. A null result comes from an exception
                                    // inside it.
                                    if (resolvedIdResult == null || resolvedIdResult.Status == SPUserQueryResultStatus.NotFound)
                                    {
                                        continue;
                                    }
                                    // From here on princId is the target principal id, which is
                                    // parsed back to an int for the group or user lookup.
                                    princId = resolvedIdResult.UserId.ToString();
                                    // Each role gets its own context. It is disposed when the
                                    // using block ends, including when continue leaves it.
                                    using (ClientContext ctx = m_client.CreateClientContext())
                                    {
                                        Web web = ctx.Web;
                                        ctx.Load(web);
                                        await ctx.ExecuteQueryAsync();
                                        Group group = null;
                                        User user = null;
                                        // Any principal type other than User, such as
                                        // SharePointGroup, is looked up as a site group by id.
                                        if (resolvedIdResult.PrincipalType != SPPrincipalType.User)
                                        {
                                            try
                                            {
                                                // A lookup failure is swallowed and group stays
                                                // null. Unlike the user branch, it does not skip the
                                                // role.
                                                group = ctx.Web.SiteGroups.GetById(int.Parse(princId));
                                                ctx.Load(group);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                group = null;
                                            }
                                        }
                                        else
                                        {
                                            try
                                            {
                                                user = ctx.Web.SiteUsers.GetById(int.Parse(princId));
                                                ctx.Load(user);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                user = null;
                                                // A user id that the target site cannot return skips
                                                // only this role, and the loop goes on with the next
                                                // Role element.
                                                continue;
                                            }
                                        }

                                        string onDuplicateAction = "";
                                        if (onDuplicateAction == "Overwrite")
                                        {
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    RoleAssignment roleAssign = web.RoleAssignments.GetByPrincipal(group);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                                else if (user != null)
                                                {
                                                    RoleAssignment roleAssign = web.RoleAssignments.GetByPrincipal(user);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                            }
                                        }
                                        else if (onDuplicateAction == "Ignore")
                                        {
                                            RoleAssignment roleAssign = null;
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    roleAssign = web.RoleAssignments.GetByPrincipal(group);
                                                    ctx.Load(roleAssign,
                                                        itm => itm.RoleDefinitionBindings);
                                                    ctx.ExecuteQuery();
                                                }
                                                else
                                                {
                                                    if (user != null)
                                                    {
                                                        roleAssign = web.RoleAssignments.GetByPrincipal(user);
                                                        ctx.Load(roleAssign,
                                                            itm => itm.RoleDefinitionBindings);
                                                        await ctx.ExecuteQueryAsync();
                                                    }
                                                }

                                                return;
                                            }
                                            catch (Exception ex)
                                            {
                                                roleAssign = null;
                                            }
                                        }


                                        // Builds a binding collection holding one role definition,
                                        // looked up by the archived Name, for example
                                        // "Contribute". If no definition with that name exists on
                                        // the target web, the failure surfaces at the
                                        // ExecuteQueryAsync below and is logged.
                                        RoleDefinitionBindingCollection roleDef = new RoleDefinitionBindingCollection(ctx);
                                        
                                        roleDef.Add(ctx.Web.RoleDefinitions.GetByName(roleName));
                                        if (group != null)
                                        {
                                            try
                                            {
                                                // Adding an assignment for a principal binds the
                                                // role to it on the web. The server call happens at
                                                // ExecuteQueryAsync, and its failure is logged
                                                // without stopping the remaining roles.
                                                web.RoleAssignments.Add(group, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "PermissionRequestAsync - AssignRoleToGroup", princId, archiveWeb.Title, archiveWeb.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                        else
                                        {
                                            try
                                            {
                                                // User branch, logged under AssignRoleToUser when
                                                // the add or the query fails.
                                                web.RoleAssignments.Add(user, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "PermissionRequestAsync - AssignRoleToUser", princId, archiveWeb.Title, archiveWeb.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // An exception anywhere in the current node's role loop ends that
                                // node. Its remaining Role elements are skipped and the while loop
                                // moves to the next PermissionSettings node.
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "PermissionRequestAsync - AssignRoles", princId, archiveWeb.Title, archiveWeb.ElementContentFolderPath, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches failures in opening or parsing the file. When this happens, no role from
                // the file is added.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "PermissionRequestAsync", archiveWeb.Title, archiveWeb.ElementContentFolderPath, ex.Message);
            }
        }

        /// <summary>
        /// List version of the role pass. Unlike the web and item versions, it does not skip a
        /// principal it cannot map. It rebuilds archived SharePoint groups through
        /// CreateGroupAsync, and it tries a site group lookup before a user lookup whatever the
        /// principal type.
        /// </summary>
        private async Task RestoreListRoleDefinitionsAsync(ArchiveListCache archiveList)
        {
            try
            {
                string permissionsFilePath = System.IO.Path.Combine(archiveList.ElementFolderPath, "permissions.xml");
                FileSystemTraversor oTraverser = FileSystemTraversorFactory
                    .CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                FileSystemInfoCache oInfoCache = oTraverser.CreateFileCache(permissionsFilePath);
                if (oInfoCache.Exists)
                {
                    using (FileStream stream = oInfoCache.OpenRead())
                    {
                        // princId lives outside the loops so the error handlers can log the
                        // principal in progress, which is either the target id or the archived id
                        // kept after a failed mapping.
                        string roleName = string.Empty;
                        string princName = string.Empty;
                        string princId = string.Empty;
                        string hidden = string.Empty;
                        string desc = string.Empty;
                        string type = string.Empty;
                        string permissionMask = string.Empty;
                        string permissionKinds = string.Empty;
                        XPathDocument doc = new XPathDocument(stream);
                        XPathNavigator nav = doc.CreateNavigator();
                        // Selects every no-namespace PermissionSettings element in the document.
                        // Each one is processed in its own try block.
                        XPathNodeIterator iter = nav.Select("//PermissionSettings", SPClaimsContext.DefaultNamespaces);
                        while (iter.MoveNext())
                        {
                            try
                            {
                                XPathNavigator node = iter.Current;
                                XmlDocument xmlDoc = new XmlDocument();
                                xmlDoc.LoadXml(node.OuterXml);
                                XmlNodeList roles = xmlDoc.DocumentElement.GetElementsByTagName("Role");
                                foreach (XmlElement elem in roles)
                                {
                                    string id = elem.GetAttribute("Id", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    roleName = elem.GetAttribute("Name", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    string title = elem.GetAttribute("Title", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    princId = elem.GetAttribute("PrincipalID", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    hidden = elem.GetAttribute("Hidden", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    desc = elem.GetAttribute("Description", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    type = elem.GetAttribute("Type", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionMask = elem.GetAttribute("PermissionMask", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionKinds = elem.GetAttribute("PermissionKinds", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    // A successful result replaces princId with the target id.
                                    // Otherwise the archived principal is looked at again to
                                    // decide whether a group must be created.
                                    var resolvedIdResult = await ResolveUserAsync(princId);
                                    
                                    if (resolvedIdResult != null && resolvedIdResult.Status != SPUserQueryResultStatus.NotFound)
                                    {
                                        princId = resolvedIdResult.UserId.ToString();
                                    }
                                    else
                                    {
                                        // Reads the archive web's principal map, keyed by the
                                        // archived id, the same data GetArchiveSiteUserInfoCache
                                        // stores in PrincipalCache.
                                        var siteUserInfoCache = await m_archiveWeb.SiteUserInfoCache;
                                        // FirstOrDefault over the dictionary's pairs yields a
                                        // default pair, whose Value is null, when the id is
                                        // absent.
                                        KeyValuePair<int, SPPrincipalCache> site_user = siteUserInfoCache.ResolvedPrincipals.FirstOrDefault(c => object.Equals(c.Key, int.Parse(princId)));
                                        // Only SharePoint groups are rebuilt. A non-group
                                        // principal that could not be mapped keeps its archived
                                        // id, which is then tried as a target group id and then as
                                        // a target user id.
                                        if (site_user.Value.Type == SPPrincipalType.SharePointGroup)
                                        {
                                            // CreateGroupAsync returns -1 when group creation
                                            // fails, and that role is then skipped. Otherwise the
                                            // new group's id replaces the archived one.
                                            int groupId = await CreateGroupAsync(site_user.Value);
                                            if (groupId == -1)
                                                continue;
                                            princId = groupId.ToString();
                                        }
                                    }

                                    using (ClientContext ctx = m_client.CreateClientContext())
                                    {
                                        Web web = ctx.Web;
                                        ctx.Load(web);
                                        await ctx.ExecuteQueryAsync();
                                        // The list is looked up by the archived title in each
                                        // role's context, because each role uses a fresh
                                        // ClientContext.
                                        List sourceList = web.Lists.GetByTitle(archiveList.Title);
                                        ctx.Load(sourceList);
                                        await ctx.ExecuteQueryAsync();

                                        Group group = null;
                                        User user = null;
                                        try
                                        {
                                            // The type of the resolved principal is not checked
                                            // here, so any id that matches a site group is bound
                                            // as a group.
                                            group = ctx.Web.SiteGroups.GetById(int.Parse(princId));
                                            ctx.Load(group);
                                            await ctx.ExecuteQueryAsync();
                                        }
                                        catch (Exception ex)
                                        {
                                            group = null;
                                        }

                                        if (group == null)
                                        {
                                            try
                                            {
                                                // Runs only when no group matched. GetUserById
                                                // resolves the id against the web's users, and a
                                                // failure skips this role.
                                                user = ctx.Web.GetUserById(int.Parse(princId));
                                                ctx.Load(user);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                user = null;
                                                continue;
                                            }
                                        }

                                        string onDuplicateAction = "";
                                        if (onDuplicateAction == "Overwrite")
                                        {
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    RoleAssignment roleAssign = sourceList.RoleAssignments.GetByPrincipal(group);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                                else if (user != null)
                                                {
                                                    RoleAssignment roleAssign = sourceList.RoleAssignments.GetByPrincipal(user);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                            }
                                        }
                                        else if (onDuplicateAction == "Ignore")
                                        {
                                            RoleAssignment roleAssign = null;
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    roleAssign = sourceList.RoleAssignments.GetByPrincipal(group);
                                                    ctx.Load(roleAssign,
                                                        itm => itm.RoleDefinitionBindings);
                                                    ctx.ExecuteQuery();
                                                }
                                                else
                                                {
                                                    if (user != null)
                                                    {
                                                        roleAssign = sourceList.RoleAssignments.GetByPrincipal(user);
                                                        ctx.Load(roleAssign,
                                                            itm => itm.RoleDefinitionBindings);
                                                        await ctx.ExecuteQueryAsync();
                                                    }
                                                }

                                                return;
                                            }
                                            catch (Exception ex)
                                            {
                                                roleAssign = null;
                                            }
                                        }


                                        // One role definition, found on the web by its archived
                                        // Name, is bound to the principal on the list.
                                        RoleDefinitionBindingCollection roleDef = new RoleDefinitionBindingCollection(ctx);
                                        roleDef.Add(ctx.Web.RoleDefinitions.GetByName(roleName));
                                        if (group != null)
                                        {
                                            try
                                            {
                                                // The assignment is created on the list, not the
                                                // web, which is possible because the list's
                                                // inheritance was broken earlier in
                                                // RestoreListPermissionsAsync.
                                                sourceList.RoleAssignments.Add(group, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                // Logged with the target or archived principal id,
                                                // the list title and its archive content folder. The
                                                // next Role element is then processed.
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreListRoleDefinitionsAsync - AssignRoleToGroup", princId, archiveList.Title, archiveList.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                        else
                                        {
                                            try
                                            {
                                                sourceList.RoleAssignments.Add(user, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreListRoleDefinitionsAsync - AssignRoleToUser", princId, archiveList.Title, archiveList.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any exception in the node, including one from the archived
                                // principal lookup or group creation above, ends the node's
                                // remaining roles. Processing resumes with the next
                                // PermissionSettings node.
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreListRoleDefinitionsAsync - AssignRoles", princId, archiveList.Title, archiveList.ElementContentFolderPath, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreListRoleDefinitionsAsync", archiveList.Title, archiveList.ElementContentFolderPath, ex.Message);
            }
        }


        /// <summary>
        /// Item version of the role pass. It maps principals the same way as the web version, but
        /// binds roles on the list item found by SyncState within the list that has the archived
        /// containing list's title.
        /// </summary>
        private async Task RestoreItemRoleDefinitionsAsync(FileSystemInfoCache infoCache)
        {
            try
            {
                string itemFolder = Path.GetDirectoryName(infoCache.FullName);
                // Derives the same ".permissions" file name as RestoreItemPermissionsAsync, so
                // both methods work on one file.
                string permissionsFilePath = System.IO.Path.Combine(itemFolder, infoCache.ArchiveEntity.Name.Replace(".metadata", "") + ".permissions");
                FileSystemTraversor oTraverser = FileSystemTraversorFactory
                    .CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                FileSystemInfoCache oInfoCache = oTraverser.CreateFileCache(permissionsFilePath);
                if (oInfoCache.Exists)
                {
                    using (FileStream stream = oInfoCache.OpenRead())
                    {
                        string roleName = string.Empty;
                        string princName = string.Empty;
                        string princId = string.Empty;
                        string hidden = string.Empty;
                        string desc = string.Empty;
                        string type = string.Empty;
                        string permissionMask = string.Empty;
                        string permissionKinds = string.Empty;
                        XPathDocument doc = new XPathDocument(stream);
                        XPathNavigator nav = doc.CreateNavigator();
                        XPathNodeIterator iter = nav.Select("//PermissionSettings", SPClaimsContext.DefaultNamespaces);
                        while (iter.MoveNext())
                        {
                            try
                            {
                                XPathNavigator node = iter.Current;
                                XmlDocument xmlDoc = new XmlDocument();
                                xmlDoc.LoadXml(node.OuterXml);
                                XmlNodeList roles = xmlDoc.DocumentElement.GetElementsByTagName("Role");
                                foreach (XmlElement elem in roles)
                                {
                                    string id = elem.GetAttribute("Id", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    roleName = elem.GetAttribute("Name", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    string title = elem.GetAttribute("Title", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    princId = elem.GetAttribute("PrincipalID", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    hidden = elem.GetAttribute("Hidden", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    desc = elem.GetAttribute("Description", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    type = elem.GetAttribute("Type", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionMask = elem.GetAttribute("PermissionMask", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    permissionKinds = elem.GetAttribute("PermissionKinds", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                    // A null or NotFound result skips the role, so no group is
                                    // created in item scope.
                                    var resolvedIdResult = await ResolveUserAsync(princId);
                                    if (resolvedIdResult == null || resolvedIdResult.Status == SPUserQueryResultStatus.NotFound)
                                    {
                                        continue;
                                    }
                                    princId = resolvedIdResult.UserId.ToString();
                                    using (ClientContext ctx = m_client.CreateClientContext())
                                    {
                                        Web web = ctx.Web;
                                        ctx.Load(web);
                                        await ctx.ExecuteQueryAsync();
                                        // Looks up the list and item again in this role's context,
                                        // because the context used to break inheritance has
                                        // already been disposed.
                                        List sourceList = web.Lists.GetByTitle(infoCache.ContainingList.Title);
                                        ctx.Load(sourceList);
                                        await ctx.ExecuteQueryAsync();
                                        // SyncState supplies the target item id, the same value
                                        // used when inheritance was broken.
                                        ListItem sourceItem = sourceList.GetItemById(m_archiveItem.SyncState);
                                        ctx.Load(sourceItem);
                                        await ctx.ExecuteQueryAsync();
                                        Group group = null;
                                        User user = null;
                                        // Principals not of type User are treated as site group
                                        // ids. A failed group lookup leaves group null without
                                        // skipping.
                                        if (resolvedIdResult.PrincipalType != SPPrincipalType.User)
                                        {
                                            try
                                            {
                                                group = ctx.Web.SiteGroups.GetById(int.Parse(princId));
                                                ctx.Load(group);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                group = null;
                                            }
                                        }
                                        else
                                        {
                                            try
                                            {
                                                user = ctx.Web.SiteUsers.GetById(int.Parse(princId));
                                                ctx.Load(user);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                user = null;
                                                // Skips only this role when the user cannot be
                                                // loaded on the target site.
                                                continue;
                                            }
                                        }

                                        string onDuplicateAction = "";
                                        if (onDuplicateAction == "Overwrite")
                                        {
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    RoleAssignment roleAssign = web.RoleAssignments.GetByPrincipal(group);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                                else if (user != null)
                                                {
                                                    RoleAssignment roleAssign = web.RoleAssignments.GetByPrincipal(user);
                                                    roleAssign.RoleDefinitionBindings.RemoveAll();
                                                    roleAssign.Update();
                                                    await ctx.ExecuteQueryAsync();
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                            }
                                        }
                                        else if (onDuplicateAction == "Ignore")
                                        {
                                            RoleAssignment roleAssign = null;
                                            try
                                            {
                                                if (group != null)
                                                {
                                                    roleAssign = web.RoleAssignments.GetByPrincipal(group);
                                                    ctx.Load(roleAssign,
                                                        itm => itm.RoleDefinitionBindings);
                                                    ctx.ExecuteQuery();
                                                }
                                                else
                                                {
                                                    if (user != null)
                                                    {
                                                        roleAssign = web.RoleAssignments.GetByPrincipal(user);
                                                        ctx.Load(roleAssign,
                                                            itm => itm.RoleDefinitionBindings);
                                                        await ctx.ExecuteQueryAsync();
                                                    }
                                                }

                                                return;
                                            }
                                            catch (Exception ex)
                                            {
                                                roleAssign = null;
                                            }
                                        }


                                        // The binding collection uses ctx, the same context that
                                        // loaded sourceItem, so the add below is sent in a single
                                        // query.
                                        RoleDefinitionBindingCollection roleDef = new RoleDefinitionBindingCollection(ctx);
                                        roleDef.Add(ctx.Web.RoleDefinitions.GetByName(roleName));
                                        if (group != null)
                                        {
                                            try
                                            {
                                                // Binds the role on the item itself, which is unique
                                                // after RestoreItemPermissionsAsync.
                                                sourceItem.RoleAssignments.Add(group, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                // Logs the archive entity name and its list's
                                                // content folder, so a failed item can be found in
                                                // the archive.
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreItemRoleDefinitionsAsync - AssignRoleToGroup", princId, infoCache.ArchiveEntity.Name, infoCache.ContainingList.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                        else
                                        {
                                            try
                                            {
                                                sourceItem.RoleAssignments.Add(user, roleDef);
                                                await ctx.ExecuteQueryAsync();
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreItemRoleDefinitionsAsync - AssignRoleToUser", princId, infoCache.ArchiveEntity.Name, infoCache.ContainingList.ElementContentFolderPath, ex.Message);
                                            }

                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Exceptions in the node's loop end that node. Remaining
                                // PermissionSettings nodes are still processed.
                                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreItemRoleDefinitionsAsync - AssignRoles", princId, infoCache.ArchiveEntity.Name, infoCache.ContainingList.ElementContentFolderPath, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "RestoreItemRoleDefinitionsAsync", infoCache.ArchiveEntity.Name, infoCache.ContainingList.ElementContentFolderPath, ex.Message);
            }
        }

        /// <summary>
        /// Maps an archived principal id to a target principal in stages, and each stage runs only
        /// while the earlier ones left the id unresolved. Groups are matched by name and returned
        /// at once. Users go through domain mapping, then through name, login and email, and
        /// finally fall back to the target context's own account. An exception outside the inner
        /// stages is logged and returns whatever result was held at that point, null at first.
        /// </summary>
        internal async Task<SPUserQueryResult> ResolveUserAsync(string sourceUserId)
        {
            SPUserQueryResult restore_user_mapped = null;
            try
            {
                // "-1" marks the user as unresolved, and the later stages check it. target_login
                // holds the login built from a domain mapping.
                string restore_user_id = "-1";
                string target_login = "";
                var archiveSiteUserInfo = await m_archiveWeb.SiteUserInfoCache;
                // The target site's user map is loaded up front but read only by the fallback
                // stage.
                var targetSiteUserInfo = await TargetContext.SiteUserInfoList;
                // A missing id yields a default pair with a null Value, which is why the stages
                // below check site_user.Value before using it. int.Parse throws on a non-numeric
                // id, and the outer catch handles that.
                KeyValuePair<int, SPPrincipalCache> site_user = archiveSiteUserInfo.ResolvedPrincipals.FirstOrDefault(c => object.Equals(c.Key, int.Parse(sourceUserId)));

                // Groups skip the domain mapping and the fallback. Their result is returned as-is
                // even when it is null or NotFound.
                if (site_user.Value != null && site_user.Value.Type == SPPrincipalType.SharePointGroup)
                {
                    restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.Name);
                    return restore_user_mapped;
                }

                try
                {
                    // 1. attempt to map using in-place domain mapping
                    if (m_client.IsDomainMappingAvailable && site_user.Value != null && m_client.Handler.settings != null)
                    {
                        List<DomainMapping> userMaps = m_client.Handler.settings.DomainMapping;
                        // A name without '|' is tried as-is first and returned when Found.
                        // Otherwise the method goes on to domain parsing, where claimValue stays
                        // empty.
                        if (!site_user.Value.Name.Contains('|'))
                        {
                            restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.Name);
                            if (restore_user_mapped != null && restore_user_mapped.Status == SPUserQueryResultStatus.Found)
                            {
                                return restore_user_mapped;
                            }
                        }

                        // With no '|' in the name, all three strings stay empty, so sourceDomain
                        // is empty and only a blank entry in a mapping's Source list can match it.
                        string claimValue = string.Empty;
                        string domainName = string.Empty;
                        string sourceDomain = string.Empty;

                        if (site_user.Value.Name.Contains('|'))
                        {
                            claimValue = site_user.Value.Name.Split('|')[1];
                        }

                        if (claimValue.Contains('\\'))
                        {
                            domainName = claimValue.Split('\\')[1];
                        }

                        if (claimValue.Contains('\\'))
                        {
                            sourceDomain = claimValue.Substring(0, claimValue.LastIndexOf('\\'));
                        }

                        // Source is a comma-separated list of domains, compared without case and
                        // surrounding spaces. Every matching mapping is queried, so a later match
                        // overwrites the result of an earlier one.
                        foreach (DomainMapping userMap in userMaps)
                        {
                            string[] owners = userMap.Source.Split(',');
                            foreach (string owner in owners)
                            {
                                if (string.Equals(owner.Trim(), sourceDomain.Trim(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    if (userMap.Target.Contains("."))
                                    {
                                        target_login = $"{domainName}@{userMap.Target}";
                                    }
                                    else
                                    {
                                        target_login = $"{userMap.Target}\\{domainName}";
                                    }

                                    // Tries the built login, then the bare account part, then the
                                    // archived email, and stops at the first query that is not
                                    // NotFound.
                                    restore_user_mapped = await TargetContext.QueryUserIDAsync(target_login);
                                    if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                                    {
                                        restore_user_mapped = await TargetContext.QueryUserIDAsync(domainName);
                                    }

                                    if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                                    {
                                        restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.Email);
                                    }

                                    // Any non-null result sets restore_user_id from UserId, even a
                                    // NotFound one, and that decides whether the next stage runs.
                                    if (restore_user_mapped != null)
                                        restore_user_id = restore_user_mapped.UserId.ToString();
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure in domain mapping is logged, and resolution goes on with the
                    // direct lookup stage.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "QueryMappedDomain -inner", sourceUserId, ex.Message);
                }

                try
                {
                    // map claim value, login name or email
                    if (site_user.Value != null && restore_user_id == "-1")
                    {
                        restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.Name);
                        if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                        {
                            restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.LoginName);
                        }

                        if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                        {
                            restore_user_mapped = await TargetContext.QueryUserIDAsync(site_user.Value.Email);
                        }

                        if (restore_user_mapped != null)
                            restore_user_id = restore_user_mapped.UserId.ToString();
                    }
                }
                catch (Exception ex)
                {
                    // Logged separately so the fallback stage below can still run.
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "QueryMappedDomain - Inner2", sourceUserId, ex.Message);
                }

                // Treats "-1", "-2" and an empty id as unresolved, and then maps the principal to
                // the account that TargetContext runs as. So a role for a user who cannot be
                // mapped is granted to that account instead.
                if (restore_user_id == "-1" || restore_user_id == "-2" || restore_user_id == "")
                {
                    int destRestoreOwnerId = -1;
                    string dest_owner_string = string.Empty;
                    // Either authentication mode takes the id from TargetContext.UserID.
                    if (m_client.currentItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.ClaimsBased)
                    {
                        destRestoreOwnerId = TargetContext.UserID;
                    }
                    else
                    {
                        destRestoreOwnerId = TargetContext.UserID;
                    }

                    // Finds the context's own user in the target site's user map, then queries by
                    // its Name, LoginName and Email in turn. If it is absent, the null Value
                    // throws here and the outer catch returns the earlier stages' result.
                    var destRestoreOwner = targetSiteUserInfo.ResolvedPrincipals.FirstOrDefault(c =>
                    object.Equals(
                            c.Key,
                            destRestoreOwnerId
                        )
                    );

                    restore_user_mapped = await TargetContext.QueryUserIDAsync(destRestoreOwner.Value.Name);
                    if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                    {
                        restore_user_mapped = await TargetContext.QueryUserIDAsync(destRestoreOwner.Value.LoginName);
                    }

                    if (restore_user_mapped == null || restore_user_mapped.Status == SPUserQueryResultStatus.NotFound)
                    {
                        restore_user_mapped = await TargetContext.QueryUserIDAsync(destRestoreOwner.Value.Email);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "QueryMappedDomain", sourceUserId, ex.Message);
            }

            // The result can be null, a NotFound result, or a found principal that may be the
            // restoring account, and callers treat anything non-null and not NotFound as usable.
            return restore_user_mapped;
        }

        /// <summary>
        /// Picks the archive web for the current scope and stores its resolved principals in
        /// PrincipalCache. ExecuteAsync calls it before any restore path.
        /// </summary>
        private async Task GetArchiveSiteUserInfoCache()
        {
            try
            {
                ArchiveWebCache archiveWeb = null;

                if(m_archiveItem != null)
                {
                    // Item scope reloads m_archiveList from the item's FileInfoCache, which throws
                    // when that link is missing. The error is then logged and PrincipalCache keeps
                    // its previous value.
                    m_archiveList = m_archiveItem.FileInfoCache.ContainingList;
                    archiveWeb = m_archiveItem.FileInfoCache.ContainingList.ParentWeb;
                }
                else if(m_archiveList == null)
                {
                    archiveWeb = m_archiveWeb;
                }
                else
                {
                    archiveWeb = m_archiveList.ParentWeb;
                }
                
                var siteUserInfoCache = await archiveWeb.SiteUserInfoCache;
                // Replaces the dictionary reference instead of copying entries into the initial
                // empty dictionary.
                PrincipalCache = siteUserInfoCache.ResolvedPrincipals;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "GetArchiveSiteUserInfoCache", ex.Message);
            }
        }

        /// <summary>
        /// Creates a site group on the target with the archived group's name and description, reads
        /// its new id back, and adds the members listed in the archive's SiteGroup_ file after
        /// mapping each through ResolveUserAsync. It returns -1 only when a step before the id is
        /// read fails.
        /// </summary>
        private async Task<int> CreateGroupAsync(SPPrincipalCache sourceGroup)
        {
            int groupId = -1;
            try
            {
                using (ClientContext ctx = m_client.CreateClientContext())
                {
                    Web web = ctx.Web;
                    ctx.Load(web);
                    await ctx.ExecuteQueryAsync();
                    GroupCollection siteGroups = web.SiteGroups;
                    ctx.Load(siteGroups);
                    await ctx.ExecuteQueryAsync();
                    GroupCreationInformation gcInfo = new GroupCreationInformation();
                    gcInfo.Title = sourceGroup.Name;
                    gcInfo.Description = sourceGroup.Description;
                    // The Group returned by Add is not kept. The new group is fetched again by
                    // name after the query to get its id.
                    siteGroups.Add(gcInfo);
                    await ctx.ExecuteQueryAsync();
                    Group destGroup = web.SiteGroups.GetByName(sourceGroup.Name);
                    ctx.Load(destGroup);
                    await ctx.ExecuteQueryAsync();
                    // From here groupId is valid. Later failures, such as a file read error, are
                    // logged but still return this id.
                    groupId = destGroup.Id;

                    FileSystemTraversor oTraverser = FileSystemTraversorFactory
                                            .CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                    // Archived group 12, for example, is stored as "SiteGroup_12.xml". Every file
                    // the traverser enumerates under the archive web folder is compared by exact
                    // name.
                    string fileName = "SiteGroup_" + sourceGroup.ID.ToString() + ".xml";
                    List<string> groupUsers = new List<string>();
                    foreach (FileSystemInfoCache infoCache in oTraverser.EnumerateFiles(m_archiveWeb.ElementFolderPath, "*.*"))
                    {
                        if (infoCache.Name == fileName)
                        {
                            XPathDocument doc = new XPathDocument(infoCache.FullName);
                            XPathNavigator nav = doc.CreateNavigator();

                            XmlDocument xmlDoc = new XmlDocument();
                            xmlDoc.LoadXml(nav.OuterXml);
                            // Only direct children named "entry" are read. The inner XML of the
                            // first child of the first child of the last child is taken as an
                            // archived member id.
                            foreach (XmlElement userElem in xmlDoc.DocumentElement.ChildNodes)
                            {
                                if (userElem.Name == "entry")
                                {
                                    string value = userElem.LastChild.FirstChild.FirstChild.InnerXml;
                                    groupUsers.Add(value);
                                }
                            }
                        }
                    }

                    foreach (string oldUserId in groupUsers)
                    {
                        // Each member goes through the full resolution, including the fallback, so
                        // a member who cannot be mapped can be added as the restoring account.
                        var resolveResult = await ResolveUserAsync(oldUserId);
                        if (resolveResult == null || resolveResult.Status == SPUserQueryResultStatus.NotFound)
                        {
                            continue;
                        }
                        try
                        {
                            User user = web.SiteUsers.GetById(resolveResult.UserId);
                            ctx.Load(user);
                            await ctx.ExecuteQueryAsync();
                            // The group is looked up again by name in the same context, and the
                            // user is added to it. Errors for a single member are swallowed so the
                            // other members are still added.
                            ctx.Web.SiteGroups.GetByName(sourceGroup.Name).Users.AddUser(user);
                            await ctx.ExecuteQueryAsync();
                        }
                        catch (Exception ex)
                        {

                        }
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPPermissionsRestore", "CreateGroupAsync", ex.Message);
            }

            // -1 tells RestoreListRoleDefinitionsAsync to skip the role. Any other value is the
            // new target group id.
            return groupId;
        }
    }
}
