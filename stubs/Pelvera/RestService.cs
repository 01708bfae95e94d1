// Stand-in for SharePoint's REST service (_api) as the maker's library calls it: answers the endpoints the program requests from the site model, in Atom form.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Newtonsoft.Json.Linq;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>
    /// Answers REST GET and POST calls from the site model. Split finds the web and the path after
    /// /_api/, then Get or Post matches a few endpoints and builds Atom feeds or entries. Any other
    /// endpoint gives null, which the context turns into a 404, whereas SharePoint serves many
    /// more. SPPrincipalCache reads a principal from such Atom properties or from a SOAP row, and
    /// SPSiteUserInfoList fills its dictionary that way from the model.
    /// </summary>
    internal static class RestService
    {
        static readonly Regex groupUsers = new Regex(@"^web/sitegroups\((\d+)\)/users$", RegexOptions.IgnoreCase);
        static readonly Regex fileByUrl = new Regex(@"^web/getfilebyserverrelativeurl\('(.*)'\)$", RegexOptions.IgnoreCase);

        /// <summary>The answer to a GET; null when the model has nothing there (404).</summary>
        public static XElement Get(SPClaimsContext context, string endpoint)
        {
            if (!Split(context, endpoint, out WebData web, out string webUrl, out string api, out var query)) return null;
            var site = context.Store.Site;
            string apiBase = webUrl.TrimEnd('/') + "/_api/";
            Match match;
            if (string.Equals(api, "web/sitegroups", StringComparison.OrdinalIgnoreCase))
                return Atom.Feed(apiBase, apiBase + "Web/SiteGroups", site.Groups.Select(g => Atom.Entry(apiBase, apiBase + "Web/SiteGroups/GetById(" + g.Id + ")", "SP.Group", Schema.Principal(g))));
            if (string.Equals(api, "web/siteusers", StringComparison.OrdinalIgnoreCase))
                return Atom.Feed(apiBase, apiBase + "Web/SiteUsers", site.Users.Select(u => Atom.Entry(apiBase, apiBase + "Web/GetUserById(" + u.Id + ")", "SP.User", Schema.Principal(u))));
            if ((match = groupUsers.Match(api)).Success)
            {
                var group = site.Groups.FirstOrDefault(g => g.Id == int.Parse(match.Groups[1].Value));
                if (group == null) return null;
                var members = group.MemberIds.Select(site.FindPrincipal).Where(p => p != null);
                return Atom.Feed(apiBase, apiBase + "Web/SiteGroups/GetById(" + group.Id + ")/Users", members.Select(u => Atom.Entry(apiBase, apiBase + "Web/GetUserById(" + u.Id + ")", "SP.User", Schema.Principal(u))));
            }
            if (string.Equals(api, "web/siteuserinfolist/items", StringComparison.OrdinalIgnoreCase))
                return UserInfoPage(context, webUrl, query);
            if ((match = fileByUrl.Match(api)).Success)
            {
                string path = HttpUtility.UrlDecode(match.Groups[1].Value).Replace("''", "'");
                var item = site.Locate(path).Item;
                if (item == null || !item.IsFile) return null;
                return Atom.Entry(apiBase, apiBase + "Web/GetFileByServerRelativeUrl('" + path + "')", "SP.File", new AtomProperties
                {
                    { "Name", item.Name }, { "ServerRelativeUrl", item.ServerRelativeUrl }, { "Length", item.Size }, { "TimeCreated", item.Created },
                    { "TimeLastModified", item.Modified }, { "UIVersionLabel", item.VersionLabel }, { "UniqueId", item.UniqueId }, { "Exists", true },
                });
            }
            return null;
        }

        /// <summary>The answer to a POST; null when the model has nothing there (404).</summary>
        public static XElement Post(SPClaimsContext context, string endpoint, string body)
        {
            // No request digest is checked here, unlike SharePoint, which refuses a POST without a
            // valid one.
            if (!Split(context, endpoint, out WebData web, out string webUrl, out string api, out _)) return null;
            string apiBase = webUrl.TrimEnd('/') + "/_api/";
            if (string.Equals(api, "web/ensureuser", StringComparison.OrdinalIgnoreCase))
            {
                string logonName = string.IsNullOrWhiteSpace(body) ? null : (string)JObject.Parse(body)["logonName"];
                // Only a principal the model already holds is found, and a group gives null.
                // SharePoint's ensureuser instead adds a valid account to the site.
                var user = context.ResolvePrincipal(logonName) as UserData;
                if (user == null) return null;
                return Atom.Entry(apiBase, apiBase + "Web/GetUserById(" + user.Id + ")", "SP.User", Schema.Principal(user));
            }
            return null;
        }

        /// <summary>One page of the user information list ($top rows after p_ID of $skiptoken); a next link ends the feed while rows remain.</summary>
        static XElement UserInfoPage(SPClaimsContext context, string webUrl, System.Collections.Specialized.NameValueCollection query)
        {
            var site = context.Store.Site;
            int top = int.TryParse(query["$top"], out int t) && t > 0 ? t : 100;
            int after = 0;
            var skip = query["$skiptoken"];
            if (skip != null)
            {
                var m = Regex.Match(skip, @"p_ID=(\d+)");
                if (m.Success) after = int.Parse(m.Groups[1].Value);
            }
            var all = site.Users.Cast<PrincipalData>().Concat(site.Groups).OrderBy(p => p.Id).Where(p => p.Id > after).ToList();
            var page = all.Take(top).ToList();
            string apiBase = webUrl.TrimEnd('/') + "/_api/";
            string next = all.Count > page.Count
                ? apiBase + "web/SiteUserInfoList/items?%24skiptoken=Paged%3dTRUE%26p_ID%3d" + page.Last().Id + "&%24top=" + top
                : null;
            return Atom.Feed(apiBase, apiBase + "Web/SiteUserInfoList/Items",
                page.Select(p => Atom.Entry(apiBase, apiBase + "Web/SiteUserInfoList/Items(" + p.Id + ")", "SP.Data.UserInfoItem", Schema.UserInfoItem(p))), next);
        }

        static bool Split(SPClaimsContext context, string endpoint, out WebData web, out string webUrl, out string api, out System.Collections.Specialized.NameValueCollection query)
        {
            web = null; webUrl = api = null; query = null;
            if (string.IsNullOrEmpty(endpoint)) return false;
            string[] parts = endpoint.Split(new[] { '?' }, 2);
            query = HttpUtility.ParseQueryString(parts.Length > 1 ? parts[1] : string.Empty);
            string path = UrlUtil.ServerRelative(parts[0]);
            int at = path.IndexOf("/_api/", StringComparison.OrdinalIgnoreCase);
            if (at < 0) return false;
            string webPath = at == 0 ? "/" : path.Substring(0, at);
            web = context.Store.Site.FindWeb(webPath);
            if (web == null) return false;
            webUrl = context.Store.AbsoluteUrl(web.ServerRelativeUrl);
            api = path.Substring(at + "/_api/".Length).Trim('/');
            return true;
        }
    }

    /// <summary>A user or group of a site, read from a REST answer (m:properties) or a SOAP row.</summary>
    public class SPPrincipalCache
    {
        public SPPrincipalCache(XPathNavigator properties)
        {
            string Value(string name) => properties.SelectSingleNode("d:" + name, SPClaimsContext.DefaultNamespaces)?.Value;
            ID = int.Parse(Value("Id") ?? Value("ID"));
            Title = Value("Title") ?? string.Empty;
            LoginName = Value("LoginName") ?? Value("Name") ?? string.Empty;
            Name = Value("Name") ?? LoginName;
            Email = Value("EMail") ?? Value("Email") ?? string.Empty;
            Description = Value("Description") ?? Value("Notes") ?? string.Empty;
            if (int.TryParse(Value("PrincipalType"), out int type)) Type = (SPPrincipalType)type;
            else Type = (Value("ContentTypeId") ?? string.Empty).StartsWith("0x010B", StringComparison.OrdinalIgnoreCase) ? SPPrincipalType.SharePointGroup
                      : string.IsNullOrEmpty(Name) ? SPPrincipalType.UnresolvedUser : SPPrincipalType.User;
        }

        public SPPrincipalCache(XmlElement row)
        {
            string Value(string name) => row.HasAttribute(name) ? row.GetAttribute(name) : null;
            ID = int.Parse(Value("ID"));
            Title = Value("Name") ?? string.Empty;
            LoginName = Value("LoginName") ?? Value("Name") ?? string.Empty;
            Name = LoginName;
            Email = Value("Email") ?? string.Empty;
            Description = Value("Description") ?? Value("Notes") ?? string.Empty;
            Type = row.LocalName == "Group" ? SPPrincipalType.SharePointGroup : SPPrincipalType.User;
        }

        public int ID { get; }
        public string Title { get; }
        public string Name { get; }
        public string LoginName { get; }
        public string Email { get; }
        public string Description { get; }
        public SPPrincipalType Type { get; }
    }

    /// <summary>The site's user information list: every user and group by id.</summary>
    public class SPSiteUserInfoList
    {
        internal SPSiteUserInfoList(SPClaimsContext context)
        {
            var site = context.Store.Site;
            foreach (var principal in site.Users.Cast<PrincipalData>().Concat(site.Groups))
            {
                var navigator = Atom.Properties(Schema.UserInfoItem(principal)).CreateNavigator();
                ResolvedPrincipals.TryAdd(principal.Id, new SPPrincipalCache(navigator));
            }
        }

        public ConcurrentDictionary<int, SPPrincipalCache> ResolvedPrincipals { get; } = new ConcurrentDictionary<int, SPPrincipalCache>();
    }
}
