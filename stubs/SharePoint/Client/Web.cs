// Stands in for the SharePoint client library's Site, Web and web collection (CSOM), bound to the webs of the site model.
using System;
using System.Collections.Generic;
using System.Linq;
using SharePointStandIn;

namespace Microsoft.SharePoint.Client
{
    public class Site : ClientObject<SiteData>
    {
        internal Site(ClientContext context) : base(context, () => context.SiteData) { }

        protected override string Describe => "Site " + Context.Url;

        public Web RootWeb => new Web(Context, () => Data.RootWeb);
    }

    public class Web : SecurableObject<WebData>
    {
        internal Web(ClientContext context, Func<WebData> find) : base(context, find) { }

        protected override string Describe => "Web " + Context.Url;

        /// <summary>
        /// These properties read the site model directly the first time they are used, with no Load
        /// or ExecuteQuery needed, unlike the client library, which throws
        /// PropertyOrFieldNotInitializedException for a property that was not loaded and executed.
        /// </summary>
        public Guid Id => Data.Id;
        public string Url => Context.Store.AbsoluteUrl(Data.ServerRelativeUrl);

        /// <summary>
        /// Counting or enumerating these collections reads the model directly without a Load,
        /// unlike the client library, which throws CollectionNotInitializedException for a
        /// collection that was not loaded.
        /// </summary>
        public ListCollection Lists => new ListCollection(this);
        public WebCollection Webs => new WebCollection(this);
        public FieldCollection Fields => new FieldCollection(Context, () => Data.Fields, () => Data.ContentTypes, null);
        public ContentTypeCollection ContentTypes => new ContentTypeCollection(Context, () => Data.ContentTypes);
        public GroupCollection SiteGroups => new GroupCollection(Context);
        public UserCollection SiteUsers => new UserCollection(Context, null);
        public RoleDefinitionCollection RoleDefinitions => new RoleDefinitionCollection(Context);

        public User GetUserById(int userId) => SiteUsers.GetById(userId);

        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl) => new Folder(Context, serverRelativeUrl);

        public File GetFileByServerRelativeUrl(string serverRelativeUrl) => new File(Context, serverRelativeUrl);

        /// <summary>The file at an absolute URL (or a server-relative one).</summary>
        public File GetFileByUrl(string fileUrl) => new File(Context, UrlUtil.ServerRelative(fileUrl));

        /// <summary>An external content type: the model holds none, so loading it fails.</summary>
        public Microsoft.BusinessData.MetadataModel.Entity GetEntity(string @namespace, string name) =>
            new Microsoft.BusinessData.MetadataModel.Entity(Context, @namespace, name);

        internal override SecurableData Parent
        {
            get
            {
                var site = Context.SiteData;
                return site.AllWebs().FirstOrDefault(w => w.Webs.Contains(Data));
            }
        }

        internal override IEnumerable<SecurableData> Children =>
            Data.Lists.SelectMany(l => new SecurableData[] { l }.Concat(l.Items)).Concat(Data.Webs.SelectMany(w => new Web(Context, () => w).Children.Prepend(w)));
    }

    public class WebCollection : ClientObjectCollection<WebData, Web>
    {
        readonly Web parent;

        internal WebCollection(Web parent) : base(parent.Context, () => parent.Data.Webs)
        {
            this.parent = parent;
        }

        internal override Web Member(Func<WebData> find, string describe) => new Web(Context, find);

        /// <summary>Creates a sub-web below this web.</summary>
        public Web Add(WebCreationInformation parameters)
        {
            WebData created = null;
            var web = new Web(Context, () => created);
            Context.Queue(() =>
            {
                var p = parent.Data;
                string url = UrlUtil.Combine(p.ServerRelativeUrl, parameters.Url.Trim('/'));
                if (Context.SiteData.FindWeb(url) != null)
                    throw new ServerException("The Web site address \"" + url + "\" is already in use.");
                created = new WebData
                {
                    Title = parameters.Title,
                    Description = parameters.Description,
                    ServerRelativeUrl = url,
                    WebTemplate = parameters.WebTemplate ?? p.WebTemplate,
                    Language = parameters.Language == 0 ? p.Language : parameters.Language,
                    HasUniqueRoleAssignments = !parameters.UseSamePermissionsAsParentSite,
                };
                p.Webs.Add(created);
            });
            return web;
        }
    }

    public class WebCreationInformation
    {
        public string Title { get; set; }
        public string Description { get; set; }
        public string Url { get; set; }
        public string WebTemplate { get; set; }
        public int Language { get; set; }
        public bool UseSamePermissionsAsParentSite { get; set; }
    }
}

namespace Microsoft.BusinessData.MetadataModel
{
    /// <summary>An external content type of Business Connectivity Services; the site model holds none.</summary>
    public class Entity : Microsoft.SharePoint.Client.ClientObject<object>
    {
        readonly string description;

        internal Entity(Microsoft.SharePoint.Client.ClientContext context, string @namespace, string name) : base(context, () => null)
        {
            description = "Entity (External Content Type) with Name '" + name + "' and Namespace '" + @namespace + "'";
        }

        protected override string Describe => description;
    }
}
