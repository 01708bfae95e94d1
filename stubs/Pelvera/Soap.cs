// Stand-in for the maker's SharePoint library's SOAP proxies (Lists, UserGroup) and helpers: the lists.asmx and usergroup.asmx answers the program asks for, from the site model.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core.ListManagement
{
    /// <summary>The lists web service of a web (Url: &lt;web&gt;/_vti_bin/lists.asmx).</summary>
    public class Lists : IDisposable
    {
        public Lists(SPClaimsContext context) { Context = context; }

        public SPClaimsContext Context { get; }
        public string Url { get; set; }

        public void Dispose() { }
    }

    public static class ListsHelper
    {
        const string SoapNs = "http://schemas.microsoft.com/sharepoint/soap/";

        /// <summary>GetVersionCollection: &lt;Versions&gt; with one &lt;Version&gt; per version of the item, newest first, carrying the field's value (the item's Author and Created hold for every version) and Modified/Editor.</summary>
        public static Task<XmlNode> GetVersionCollectionAsync(Lists service, string listId, string itemId, string fieldName) => Task.Run(() =>
        {
            var context = service.Context;
            var web = context.Store.Site.FindWebContaining(UrlUtil.ServerRelative(service.Url.Replace("/_vti_bin/lists.asmx", string.Empty))) ?? context.Web.Data;
            var list = Guid.TryParse(listId, out var id) ? web.FindList(id) : web.FindList(listId);
            var item = list?.FindItem(int.Parse(itemId)) ?? throw new InvalidOperationException("Item does not exist: " + listId + "/" + itemId);
            XNamespace ns = SoapNs;
            var versions = new XElement(ns + "Versions");
            versions.Add(Version(context, ns, fieldName, item, item.VersionLabel, item.Modified, item.EditorId, item.Values));
            foreach (var v in item.Versions.AsEnumerable().Reverse())
                versions.Add(Version(context, ns, fieldName, item, v.VersionLabel, v.Created, v.CreatedById, v.Values));
            var doc = new XmlDocument();
            doc.LoadXml(versions.ToString(SaveOptions.DisableFormatting));
            return (XmlNode)doc.DocumentElement;
        });

        static XElement Version(SPClaimsContext context, XNamespace ns, string fieldName, ItemData item, string label, DateTime modified, int editorId, IDictionary<string, object> values)
        {
            var e = new XElement(ns + "Version");
            string value = fieldName == "_UIVersionString" ? label
                         : fieldName == "Modified" || fieldName == "Editor" ? null
                         : fieldName == "Author" ? User(context, item.AuthorId)
                         : fieldName == "Created" ? Text(item.Created)
                         : values.TryGetValue(fieldName, out var v) ? Text(v) : null;
            if (value != null) e.SetAttributeValue(fieldName, value);
            e.SetAttributeValue("Modified", modified.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture));
            e.SetAttributeValue("Editor", User(context, editorId));
            return e;
        }

        static string User(SPClaimsContext context, int id)
        {
            var user = context.Store.Site.FindPrincipal(id);
            return id + ";#" + (user?.Title ?? string.Empty) + ",#" + (user?.LoginName ?? string.Empty);
        }

        static string Text(object value)
        {
            switch (value)
            {
                case null: return string.Empty;
                case JObject o when o["LookupId"] != null: return (int)o["LookupId"] + ";#" + (string)o["LookupValue"];
                case JObject o when o["Url"] != null: return (string)o["Url"] + ", " + (string)o["Description"];
                case JArray a: return string.Join(";#", a.Select(x => x is JObject xo && xo["LookupId"] != null ? (int)xo["LookupId"] + ";#" + (string)xo["LookupValue"] : x.ToString()));
                case DateTime t: return t.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }
    }
}

namespace Pelvera.SharePoint.Core.UserGroupManagement
{
    /// <summary>The users and groups web service of a web (Url: &lt;web&gt;/_vti_bin/usergroup.asmx).</summary>
    public class UserGroup : IDisposable
    {
        public UserGroup(SPClaimsContext context) { Context = context; }

        public SPClaimsContext Context { get; }
        public string Url { get; set; }

        public void Dispose() { }
    }

    public static class UserGroupsHelper
    {
        const string DirectoryNs = "http://schemas.microsoft.com/sharepoint/soap/directory/";

        /// <summary>GetUserCollectionFromSite: &lt;GetUserCollectionFromSite&gt;&lt;Users&gt;&lt;User …/&gt;….</summary>
        public static Task<XmlNode> GetAllUserCollectionFromSiteAsync(UserGroup service) =>
            Task.Run(() => Node(new XElement(Ns + "GetUserCollectionFromSite", new XElement(Ns + "Users", service.Context.Store.Site.Users.Select(User)))));

        /// <summary>GetGroupCollectionFromSite: &lt;GetGroupCollectionFromSite&gt;&lt;Groups&gt;&lt;Group …/&gt;….</summary>
        public static Task<XmlNode> GetAllGroupCollectionFromSiteAsync(UserGroup service) =>
            Task.Run(() => Node(new XElement(Ns + "GetGroupCollectionFromSite", new XElement(Ns + "Groups", service.Context.Store.Site.Groups.Select(g =>
                new XElement(Ns + "Group", new XAttribute("ID", g.Id), new XAttribute("Name", g.Title ?? ""), new XAttribute("Description", g.Description ?? ""),
                    new XAttribute("OwnerID", g.OwnerId), new XAttribute("OwnerIsUser", service.Context.Store.Site.FindPrincipal(g.OwnerId) is UserData ? "True" : "False")))))));

        /// <summary>GetUserCollectionFromGroup: the group's members.</summary>
        public static Task<XmlNode> GetAllUserCollectionFromGroupAsync(UserGroup service, string groupName) => Task.Run(() =>
        {
            var site = service.Context.Store.Site;
            var group = site.FindGroup(groupName) ?? throw new InvalidOperationException("Group cannot be found: " + groupName);
            return Node(new XElement(Ns + "GetUserCollectionFromGroup", new XElement(Ns + "Users",
                group.MemberIds.Select(site.FindPrincipal).OfType<UserData>().Select(User))));
        });

        static XNamespace Ns => DirectoryNs;

        static XElement User(UserData u) =>
            new XElement(Ns + "User", new XAttribute("ID", u.Id), new XAttribute("Sid", ""), new XAttribute("Name", u.Title ?? ""),
                new XAttribute("LoginName", u.LoginName ?? ""), new XAttribute("Email", u.Email ?? ""), new XAttribute("Notes", ""),
                new XAttribute("IsSiteAdmin", u.IsSiteAdmin ? "True" : "False"), new XAttribute("IsDomainGroup", u.IsSecurityGroup ? "True" : "False"));

        static XmlNode Node(XElement e)
        {
            var doc = new XmlDocument();
            doc.LoadXml(e.ToString(SaveOptions.DisableFormatting));
            return doc.DocumentElement;
        }
    }
}
