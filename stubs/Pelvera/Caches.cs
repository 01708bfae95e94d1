// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): the site, web, list, item, folder, field, attachment and version caches, read from the SharePoint stand-in's site model.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>The site collection of a context.</summary>
    public class SPSiteCache
    {
        readonly SPClaimsContext context;

        internal SPSiteCache(SPClaimsContext context) { this.context = context; }

        public Guid ID => context.Store.Site.Id;
        public string ServerRelativeUrl => context.Store.Site.ServerRelativeUrl;
        public string Url => context.Store.Url;

        /// <summary>Makes the signed-in user an administrator of the site collection at the URL (a tenant administrator's call); false with the reason when it fails.</summary>
        public bool GrantSiteAdminAccess(string siteUrl, ref string error) => SetSiteAdmin(siteUrl, true, ref error);

        /// <summary>Takes the administrator right GrantSiteAdminAccess gave back from the signed-in user.</summary>
        public bool RevokeSiteAdminAccess(string siteUrl, ref string error) => SetSiteAdmin(siteUrl, false, ref error);

        bool SetSiteAdmin(string siteUrl, bool admin, ref string error)
        {
            var store = SiteStore.Open(siteUrl);
            if (store == null) { error = "Site does not exist: " + siteUrl; return false; }
            if (!context.IsSiteAdmin) { error = "The signed-in user is not an administrator of " + Url; return false; }
            var user = store.Site.Users.FirstOrDefault(u => string.Equals(u.LoginName, context.UserName, StringComparison.OrdinalIgnoreCase)
                                                            || string.Equals(u.Email, context.UserName, StringComparison.OrdinalIgnoreCase));
            if (user == null)
            {
                if (!admin) return true;
                user = new UserData { Id = store.Site.NewPrincipalId(), LoginName = context.UserName, Title = context.UserName };
                store.Site.Users.Add(user);
            }
            user.IsSiteAdmin = admin;
            store.Save();
            return true;
        }

        /// <summary>The site as the REST service answers _api/site (Site.xml of an archive).</summary>
        public string SiteSchemaXml
        {
            get
            {
                var p = new AtomProperties { { "Id", ID }, { "ServerRelativeUrl", ServerRelativeUrl }, { "Url", Url }, { "CompatibilityLevel", 15 } };
                return Atom.Entry(Url + "/_api/", Url + "/_api/site", "SP.Site", p).ToString();
            }
        }
    }

    /// <summary>A web (site) of the model.</summary>
    public partial class SPWebCache
    {
        /// <summary>What a server can do; the stand-in does all of it.</summary>
        public enum FeatureSupported { GetListByUrl, MinimalResourcePermissions }

        internal WebData Data;

        internal SPWebCache(SPClaimsContext context, WebData data)
        {
            Context = context;
            Data = data;
        }

        public SPClaimsContext Context { get; }
        public Guid ID => Data?.Id ?? Guid.Empty;
        public string Title => Data?.Title;
        public string Description => Data?.Description;
        public string ServerRelativeUrl => Data?.ServerRelativeUrl;
        public string Url => Context.Store.AbsoluteUrl(Data?.ServerRelativeUrl);
        public bool IsRootWeb => Data != null && Data == Context.Store.Site.RootWeb;
        public DateTime LastItemModifiedDate => Data?.LastItemModifiedDate ?? DateTime.MinValue;
        public Task<string> SiteID => Task.FromResult(Context.Store.Site.Id.ToString());
        public Task<int> LocaleId => Task.FromResult(Data.Language);
        public Task<bool> HasUniquePermissions => Task.FromResult(Data.HasUniqueRoleAssignments);

        public Task<IEnumerable<SPListCache>> Lists => Task.FromResult<IEnumerable<SPListCache>>(Data.Lists.Select(l => new SPListCache(this, l)).ToList());
        public Task<IEnumerable<SPWebCache>> Webs => Task.FromResult<IEnumerable<SPWebCache>>(Data.Webs.Select(w => new SPWebCache(Context, w)).ToList());
        public Task<List<SPFieldCache>> Fields => Task.FromResult(Data.Fields.Select(f => new SPFieldCache(Context, f)).ToList());
        public Task<List<SPContentTypeCache>> ContentTypes => Task.FromResult(Data.ContentTypes.Select(c => new SPContentTypeCache(c)).ToList());

        public Task<string> SchemaXml => Task.FromResult(Schema.Web(Context, Data).ToString());
        public Task<string> FieldsSchemaXml => Task.FromResult(Schema.Fields(Url, Data.Fields).ToString());
        public Task<string> ContentTypesSchemaXml => Task.FromResult(Schema.ContentTypes(Url, Data.ContentTypes).ToString());

        public bool HasSupport(FeatureSupported feature) => true;

        /// <summary>Reads the web again from the model (a restore may have changed it).</summary>
        public Task MountAsync()
        {
            Data = Context.Store.Site.FindWeb(Data?.Id ?? Guid.Empty) ?? Context.Store.Site.FindWeb(Data?.ServerRelativeUrl) ?? Data;
            return Task.CompletedTask;
        }

        public Task<SPListCache> GetListByIdAsync(Guid id)
        {
            var list = Data.FindList(id) ?? throw new FileNotFoundException("List does not exist: " + id);
            return Task.FromResult(new SPListCache(this, list));
        }

        /// <summary>The list whose root folder holds the URL (a list URL, a view or a file in it).</summary>
        public Task<SPListCache> GetListByUrlAsync(Uri url)
        {
            string path = UrlUtil.ServerRelative(url.AbsoluteUri);
            var list = Data.Lists.Where(l => UrlUtil.IsUnder(path, l.RootFolderUrl)).OrderByDescending(l => l.RootFolderUrl.Length).FirstOrDefault()
                       ?? throw new FileNotFoundException("List does not exist: " + url);
            return Task.FromResult(new SPListCache(this, list));
        }
    }

    /// <summary>A list or library of the model.</summary>
    public partial class SPListCache
    {
        internal ListData Data;

        internal SPListCache(SPWebCache parentWeb, ListData data)
        {
            ParentWeb = parentWeb;
            Data = data;
        }

        /// <summary>A list of a web by id, as a restore names one it has just created; MountAsync reads it.</summary>
        public SPListCache(SPClaimsContext context, SPWebCache parentWeb, Guid listId)
        {
            ParentWeb = parentWeb ?? context.Web;
            Data = ParentWeb.Data.FindList(listId) ?? new ListData { Id = listId };
        }

        public SPWebCache ParentWeb { get; }
        public SPClaimsContext Context => ParentWeb.Context;
        public Guid ID => Data.Id;
        public string Title => Data.Title;
        public string Description => Data.Description;
        public string EntityTypeName => Data.EntityTypeName;
        public bool Hidden => Data.Hidden;
        public string ImageUrl => string.IsNullOrEmpty(Data.ImageUrl) ? "/_layouts/15/images/" + (Data.IsLibrary ? "itdl.png" : "itgen.png") : Data.ImageUrl;
        public int ItemCount => Data.Items.Count;
        public DateTime LastItemModifiedDate => Data.LastItemModifiedDate;
        public SPBaseType BaseType => (SPBaseType)Data.BaseType;
        public Task<SPListTemplateType> BaseTemplate => Task.FromResult((SPListTemplateType)Data.BaseTemplate);
        public Task<string> ServerRelativeUrl => Task.FromResult(Data.RootFolderUrl);
        public Task<string> AbsoluteUrl => Task.FromResult(Context.Store.AbsoluteUrl(Data.RootFolderUrl));
        public Task<bool> HasUniquePermissions => Task.FromResult(Data.HasUniqueRoleAssignments);
        public Task<IList<SPFieldCache>> Fields => Task.FromResult<IList<SPFieldCache>>(Data.Fields.Select(f => new SPFieldCache(Context, f)).ToList());
        public Task<List<SPContentTypeCache>> ContentTypes => Task.FromResult(Data.ContentTypes.Select(c => new SPContentTypeCache(c)).ToList());

        public Task<string> SchemaXml => Task.FromResult(Schema.List(Context, ParentWeb.Data, Data).ToString());
        public Task<string> FieldsSchemaXml => Task.FromResult(Schema.Fields(ParentWeb.Url, Data.Fields).ToString());
        public Task<string> ContentTypesSchemaXml => Task.FromResult(Schema.ContentTypes(ParentWeb.Url, Data.ContentTypes).ToString());
        public Task<string> ViewsSchemaXml => Task.FromResult(Schema.Views(ParentWeb.Url, Data).ToString());
        public Task<string> RoleAssignmentsSchemaXml => Task.FromResult(Schema.RoleAssignments(Context, ParentWeb.Url, Data).ToString());
        public Task<string> ServerRelativeUrlSchemaXml => Task.FromResult(Schema.RootFolder(ParentWeb.Url, Data).ToString());

        /// <summary>Reads the list again from the model.</summary>
        public Task MountAsync()
        {
            ParentWeb.MountAsync();
            Data = ParentWeb.Data.FindList(Data.Id) ?? throw new FileNotFoundException("List does not exist: " + Data.Id);
            return Task.CompletedTask;
        }

        /// <summary>Every item, file and folder of the list, folders first by depth; stops when the callback returns false.</summary>
        public async Task GetItemsAsync(Func<SPItemCache, Task<bool>> onItem)
        {
            foreach (var item in Data.Items.OrderBy(i => i.FolderUrl.Length).ThenBy(i => i.Id).ToList())
            {
                if (!await onItem(new SPItemCache(this, item))) break;
            }
        }

        /// <summary>Files and folders directly in a folder (the root folder when the URL is empty); stops when the callback returns false.</summary>
        public async Task GetFilesAndFoldersAsync(string serverRelativeFolderUrl, Func<SPItemCache, Task<bool>> onItem)
        {
            foreach (var item in Data.ItemsIn(serverRelativeFolderUrl).ToList())
            {
                if (!await onItem(new SPItemCache(this, item))) break;
            }
        }

        public Task<SPItemCache> GetItemByUrlAsync(Uri url)
        {
            var item = Data.FindItemByUrl(UrlUtil.ServerRelative(url.AbsoluteUri)) ?? throw new FileNotFoundException("Item does not exist: " + url);
            return Task.FromResult(new SPItemCache(this, item));
        }
    }

    /// <summary>A list item, file or folder of the model.</summary>
    public partial class SPItemCache
    {
        public enum FeatureSupported { OfflineAvailableFeatureSet }

        internal ItemData Data;

        internal SPItemCache(SPListCache list, ItemData data)
        {
            ContainingList = list;
            Data = data;
        }

        public SPListCache ContainingList { get; }
        public SPClaimsContext Context => ContainingList.Context;
        public string ID => Data.Id.ToString();
        public string Title => Data.Title;
        public bool IsFolder => Data.IsFolder;
        public string FSObjType => Data.FileSystemObjectType.ToString();
        public string AuthorId => Data.AuthorId.ToString();
        public string EditorId => Data.EditorId.ToString();
        public string Created => Data.Created.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ");
        public string Modified => Data.Modified.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ");
        public string UIVersionString => Data.VersionLabel;
        /// <summary>The version number as SharePoint keeps it: major * 512 + minor.</summary>
        public string UIVersion => Schema.VersionNumber(Data.VersionLabel).ToString();
        public bool HasAttachments => Data.Attachments.Count > 0;
        /// <summary>The item's URL: the file or folder URL, or for a list item its display form URL.</summary>
        public string ItemUrl => Data.IsFile || Data.IsFolder || ContainingList.Data.IsLibrary
            ? Context.Store.AbsoluteUrl(Data.ServerRelativeUrl)
            : Context.Store.AbsoluteUrl(ContainingList.Data.RootFolderUrl + "/DispForm.aspx?ID=" + Data.Id);
        public Task<string> Name => Task.FromResult(Data.Name);
        public Task<string> ServerRelativeUrl => Task.FromResult(Data.ServerRelativeUrl);
        public Task<long> Size => Task.FromResult(Data.Size);
        public Task<bool> IsUnique => Task.FromResult(Data.HasUniqueRoleAssignments);
        public Task<string> ItemPropertiesXml => Task.FromResult(Schema.Item(ContainingList, Data).ToString());

        public Task<IList<SPAttachmentCache>> Attachments => Task.FromResult<IList<SPAttachmentCache>>(
            Data.Attachments.Select(a => new SPAttachmentCache(this, a)).ToList());

        /// <summary>Earlier versions of a file (the current one is the item itself).</summary>
        public Task<IList<SPItemVersionCache>> Versions => Task.FromResult<IList<SPItemVersionCache>>(
            Data.Versions.Select(v => new SPItemVersionCache(this, v)).ToList());

        /// <summary>The stand-in's server offers no offline feature set: files and versions are downloaded by their URLs.</summary>
        public bool HasSupport(FeatureSupported feature) => false;

        public Task MountAsync()
        {
            Data = ContainingList.Data.FindItem(Data.UniqueId) ?? Data;
            return Task.CompletedTask;
        }

        public Task<SPFolderCache> GetFolderCacheAsync() => Task.FromResult(new SPFolderCache(this));

        /// <summary>Writes the file's current content to the stream; false when the item holds no file.</summary>
        public async Task<bool> CopyToAsync(Stream output)
        {
            if (!Data.IsFile) return false;
            using (var content = Context.Store.OpenContent(Data.FilePath)) await content.CopyToAsync(output);
            return true;
        }
    }

    public class SPFolderCache
    {
        readonly SPItemCache item;

        internal SPFolderCache(SPItemCache item) { this.item = item; }

        public SPItemCache Item => item;
        public string Name => item.Data.Name;
        public string ServerRelativeUrl => item.Data.ServerRelativeUrl;
        public string AbsoluteUrl => item.Context.Store.AbsoluteUrl(item.Data.ServerRelativeUrl);
        public Guid UniqueId => item.Data.UniqueId;
        public DateTime Modified => item.Data.Modified;
    }

    public class SPAttachmentCache
    {
        public enum FeatureSupported { OfflineAvailableFeatureSet }

        readonly SPItemCache item;
        readonly AttachmentData data;

        internal SPAttachmentCache(SPItemCache item, AttachmentData data)
        {
            this.item = item;
            this.data = data;
        }

        public string Name => data.FileName;
        /// <summary>Server-relative URL: &lt;list&gt;/Attachments/&lt;item id&gt;/&lt;file name&gt;.</summary>
        public string Url => Schema.AttachmentUrl(item.ContainingList.Data, item.Data, data);
        public Task<long> Size => Task.FromResult(new FileInfo(item.Context.Store.FullPath(data.FilePath)).Length);

        /// <summary>No offline feature set (see SPItemCache.HasSupport): attachments are downloaded by their URLs.</summary>
        public bool HasSupport(FeatureSupported feature) => false;

        public async Task<bool> CopyToAsync(Stream output)
        {
            using (var content = item.Context.Store.OpenContent(data.FilePath)) await content.CopyToAsync(output);
            return true;
        }
    }

    public class SPItemVersionCache
    {
        readonly SPItemCache item;
        readonly VersionData data;

        internal SPItemVersionCache(SPItemCache item, VersionData data)
        {
            this.item = item;
            this.data = data;
        }

        public string VersionString => data.VersionLabel;
        public long Size => data.Size;
        /// <summary>Absolute URL of the version's content: &lt;web&gt;/_vti_history/&lt;version id&gt;/&lt;file URL below the web&gt;.</summary>
        public string VersionUrl => item.Context.Store.AbsoluteUrl(Schema.VersionUrl(item.ContainingList.ParentWeb.Data, item.Data, data));
    }

    /// <summary>A content type of a web or list.</summary>
    public class SPContentTypeCache
    {
        readonly ContentTypeData data;

        internal SPContentTypeCache(ContentTypeData data) { this.data = data; }

        public string Name => data.Name;
    }

    /// <summary>A field (column) of a web or list.</summary>
    public class SPFieldCache
    {
        readonly SPClaimsContext context;
        readonly FieldData data;

        internal SPFieldCache(SPClaimsContext context, FieldData data)
        {
            this.context = context;
            this.data = data;
        }

        public string InternalName => data.InternalName;
        public string DisplayName => data.Title;
        public string FieldType => data.TypeAsString;
        public bool Hidden => data.Hidden;
        public bool ReadOnlyField => data.ReadOnlyField;
        public bool Required => data.Required;
        public string TermSetId => Schema.FieldProperty(data, "TermSetId");
        public string TermStoreId => Schema.FieldProperty(data, "SspId");
        public string TermSetName =>
            Guid.TryParse(TermSetId, out var id) ? context.Store.Site.TermStore?.FindTermSet(id)?.Name ?? string.Empty : string.Empty;
    }
}
