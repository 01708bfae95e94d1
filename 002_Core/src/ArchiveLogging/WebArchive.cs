using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Core;
using Pelvera.SharePoint.Core;
using System.IO;
using Diagnostics2;
using System.Threading;
using Core.Extensions;
using Core.Archive;
using Core.Archive.Models;

namespace ArchiveLogging
{
    /// <summary>
    /// Archives one web into folders under Product.ArchiveTimestampFolder: ArchiveWebAsync writes
    /// the web's metadata files, hands each visible list to the archive service, then builds a
    /// child WebArchive for each subsite and recurses depth-first.
    /// </summary>
    class WebArchive : SPObjectArchiveBase
    {
        /// <summary>
        /// The web being archived; it supplies the schema XML, lists, subsites and client context
        /// read during ArchiveWebAsync.
        /// </summary>
        private readonly SPWebCache web;
        /// <summary>
        /// Folder for this web's archive; child WebArchive instances build their own paths under
        /// it.
        /// </summary>
        private readonly string webFolderPath;
        /// <summary>
        /// Folder that holds this web's metadata files; it sits beside webFolderPath as a sibling
        /// named with a ".config" suffix, not inside it.
        /// </summary>
        private readonly string webFolderConfigPath;
        private readonly ArchiveClient client = null;

        /// <summary>
        /// Root-web constructor: for OneDrive and site-collection jobs the folder is named after
        /// the site collection ID, otherwise after the web ID, e.g. site ID S gives
        /// ArchiveTimestampFolder/S and ArchiveTimestampFolder/S.config.
        /// </summary>
        internal WebArchive(ArchiveClient spclient, SPWebCache spweb)
            : base(spclient, spweb.ID, spweb.Title)
        {
            client = spclient;
            web = spweb;
            if (client.Handler.TypeOfArchive == ArchiveJobType.OneDrive ||
                client.Handler.TypeOfArchive == ArchiveJobType.SiteCollections)
            {
                webFolderPath = Path.Combine(Product.ArchiveTimestampFolder, spweb.Context.Site.ID.ToString());
                webFolderConfigPath = Path.Combine(Product.ArchiveTimestampFolder, spweb.Context.Site.ID.ToString() + ".config");
            }
            else
            {
                webFolderPath = Path.Combine(Product.ArchiveTimestampFolder, spweb.ID.ToString());
                webFolderConfigPath = Path.Combine(Product.ArchiveTimestampFolder, spweb.ID.ToString() + ".config");
            }
        }

        /// <summary>
        /// Subsite constructor: copies the parent's client and places both folders inside the
        /// parent's WebFolderPath, so the folder tree mirrors the web hierarchy, e.g. parent folder
        /// P and subsite ID W give P/W and P/W.config.
        /// </summary>
        internal WebArchive(WebArchive from, SPWebCache spweb)
            : base(from.Client, spweb.ID, spweb.Title)
        {
            client = from.Client;
            web = spweb;
            if (client.Handler.TypeOfArchive == ArchiveJobType.OneDrive ||
                client.Handler.TypeOfArchive == ArchiveJobType.SiteCollections)
            {
                // Under OneDrive and site-collection jobs a subsite shares the site collection ID
                // with its siblings, so its folder is named after its own web ID, one level deeper.
                webFolderPath = Path.Combine(@from.WebFolderPath, spweb.ID.ToString());
                webFolderConfigPath = Path.Combine(@from.WebFolderPath, spweb.ID.ToString() + ".config");
            }
            else
            {
                webFolderPath = Path.Combine(@from.WebFolderPath, spweb.ID.ToString());
                webFolderConfigPath = Path.Combine(@from.WebFolderPath, spweb.ID.ToString() + ".config");
            }
        }

        #region Internal Methods

        /// <summary>
        /// Runs synchronously and wraps its result in a completed task; the three directories are
        /// created in order, so the timestamp root exists before the web folders beneath it.
        /// </summary>
        internal Task<bool> PrepareAsync()
        {
            bool @return = true;
            try
            {
                this.FileHandler.CreateDirectoryIfNotExists(Product.ArchiveTimestampFolder);
                this.FileHandler.CreateDirectoryIfNotExists(webFolderPath);
                // The ".config" path is created as a directory because the metadata writers place
                // several files inside it.
                this.FileHandler.CreateDirectoryIfNotExists(webFolderConfigPath);
            }
            catch (Exception ex)
            {
                // A failure in any of the three creations is logged and yields false, so
                // ArchiveWebAsync writes nothing for this web.
                @return = false;
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPSiteArchive", "PrepareAsync", ex.Message);
            }
            // The non-short-circuit & still evaluates both flags; the task result is true only if
            // the directories were created and the client can still proceed.
            return System.Threading.Tasks.Task.FromResult(this.client.CanProceed & @return);
        }

        internal async Task EnumerateListsAsync()
        {
            try
            {
                if (this.client.CanProceed && this.client.HaveLicensedUnits)
                {
                    IEnumerable<SPListCache> lists = await web.Lists;
                    foreach (var list in lists)
                    {
                        // Hidden lists are skipped and are not archived.
                        if (list.Hidden)
                            continue;
                        // The client state is checked again before every list, because it can
                        // change while earlier lists are archived; once it fails, the remaining
                        // lists are abandoned.
                        if (this.client.CanProceed && this.client.HaveLicensedUnits)
                        {
                            try
                            {
                                // Blocks while the claims context reports throttling, so each list
                                // request waits before starting.
                                SPClaimsContext.WaitIfThrottled();
                                var args = new SPListArchive(this, list);
                                // Each list goes to the archive service with this WebArchive as
                                // its parent; a failure is logged with the list's ID and the loop
                                // moves on to the next list.
                                await this.client.ArchiveService.ExecuteAsync(args);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.Instance().WriteError(list.ID, "SPSiteArchive", "EnumerateListsAsync", list.EntityTypeName, ex.Message);
                            }
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "SPSiteArchive", "EnumerateLists", ex.Message);
            }
        }

        internal async Task EnumerateSubSitesAsync()
        {
            try
            {
                if (this.client.CanProceed && this.client.HaveLicensedUnits)
                {
                    // A null subsite collection ends the method with nothing archived and nothing
                    // counted.
                    var webs = await web.Webs;
                    if (webs == null)
                        return;

                    foreach (var sweb in webs)
                    {
                        try
                        {
                            // The status message is replaced for each subsite, so it shows the
                            // subsite currently being archived.
                            this.client.ArchiveStats.statusMessage = "Archiving '" + sweb.Title + "'...";
                            SPClaimsContext.WaitIfThrottled();
                            // The subsite is mounted if required before its archiver is created.
                            await sweb.MountIfRequiredAsync();
                            var archiver = new WebArchive(this, sweb);
                            await archiver.ArchiveWebAsync();
                            // The exported sites count is shared across concurrent archive work, so it is
                            // incremented atomically. ArchiveWebAsync catches its own exceptions,
                            // so a subsite is counted even when it stopped early; only a failure
                            // before that call leaves it uncounted.
                            Interlocked.Increment(ref this.client.ArchiveStats.sitesExportedCount);
                        }
                        catch (Exception ex)
                        {
                            // A failure for one subsite is logged and the loop continues with its
                            // siblings.
                            ErrorLogger.Instance().WriteLine(Guid.Empty, "ArchiveClient", "EnumerateSubSitesAsync", ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "ArchiveClient", "EnumerateSubSitesAsync", ex.Message);
            }
        }

        /// <summary>
        /// Order of work: prepare folders, write web metadata and schema files, write API-specific
        /// users, groups and site schema, write role permissions, archive lists, then recurse into
        /// subsites.
        /// </summary>
        internal async Task ArchiveWebAsync()
        {
            try
            {
                if (this.client.CanProceed && this.client.HaveLicensedUnits)
                {
                    // PrepareAsync is only called while the client can proceed and has licensed
                    // units; otherwise created is false and this web is skipped.
                    bool created = this.client.CanProceed && this.client.HaveLicensedUnits ? await this.PrepareAsync() : false;
                    if (created)
                    {
                        await this.WriteWebMetadataAsync(this.web, this.webFolderConfigPath);
                        // ContentTypes.xml, Web.xml and Fields.xml are each written into the
                        // config folder from the web's corresponding schema XML.
                        string sXmlFilePath = Path.Combine(this.webFolderConfigPath, "ContentTypes.xml");
                        await this.WriteTextFileAsync(sXmlFilePath, await this.web.ContentTypesSchemaXml);
                        sXmlFilePath = null;

                        sXmlFilePath = Path.Combine(this.webFolderConfigPath, "Web.xml");
                        await this.WriteTextFileAsync(sXmlFilePath, await this.web.SchemaXml);
                        sXmlFilePath = null;

                        sXmlFilePath = Path.Combine(this.webFolderConfigPath, "Fields.xml");
                        await this.WriteTextFileAsync(sXmlFilePath, await this.web.FieldsSchemaXml);
                        sXmlFilePath = null;

                        // With the server-side API, groups and users are written via REST together
                        // with Site.xml; with the client-side API, only user info is written via
                        // SOAP; any other handler type writes neither.
                        if (web.Context.ApiHandlerType == WebApiHandlerType.ServerSideApi)
                        {
                            await this.WriteSiteGroupsRestAsync(web.Context, this.webFolderConfigPath);
                            await this.WriteSiteUserInfoUsingRestAsync(web.Context, this.webFolderConfigPath);
                            await this.WriteTextFileAsync(Path.Combine(this.webFolderConfigPath, "Site.xml"), web.Context.Site.SiteSchemaXml);
                        }
                        else if(web.Context.ApiHandlerType == WebApiHandlerType.ClientSideApi)
                        {
                            await this.WriteSiteUserInfoUsingSoapAsync(this.web, this.webFolderConfigPath);
                        }

                        // Role permissions are written for every web, whatever the API handler
                        // type.
                        await this.WriteWebRolePermissionsAsync(web, this.webFolderConfigPath);

                        // Lists are archived before subsites, so a web's own content is finished
                        // before descending.
                        await this.EnumerateListsAsync();
                        await this.EnumerateSubSitesAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception abandons the remaining steps for this web but is not rethrown, so
                // the caller in EnumerateSubSitesAsync still counts the subsite.
                ErrorLogger.Instance().WriteError(Guid.Empty, "ArchiveClient", "ArchiveWebAsync", ex.Message);
            }
        }

        #endregion

        #region Internal Properties
        
        internal SPWebCache Web
        {
            get
            {
                return this.web;
            }
        }

        internal ArchiveClient Client
        {
            get
            {
                return client;
            }
        }

        /// <summary>
        /// Used by the subsite constructor as the base path for child folders.
        /// </summary>
        internal string WebFolderPath
        {
            get
            {
                return webFolderPath;
            }
        }

        internal string WebFolderConfigPath
        {
            get
            {
                return webFolderConfigPath;
            }
        }

        #endregion
    }
}

namespace Core.Archive
{
    /// <summary>
    /// Carries the result of a repository creation; the constructor and setters are internal, so
    /// only code in this assembly can build or fill one.
    /// </summary>
    public class RepoCreationResult
    {
        internal RepoCreationResult() { }

        public bool IsSuccessStatusCode { get; internal set; }

        public int StatusCode { get; internal set; }

        public string Status { get; internal set; }

        public string Remarks { get; internal set; }

    }

}
