// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.ClientApplicationContext, .OneDrive.M365Context): the interactive Microsoft 365 sign-in and its Graph calls, over the SharePoint stand-in's site model.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Teams;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>
    /// An application's sign-in to a Microsoft 365 tenant. The stand-in's tenant is a host of the model (the one the token cache
    /// names, else the first host folder); the signed-in user is the one the cache names, else the current Windows user. The cache
    /// file keeps both, as a token cache keeps the account.
    /// </summary>
    public class ClientApplicationContext
    {
        readonly string cacheFilePath;

        ClientApplicationContext(string cacheFilePath)
        {
            this.cacheFilePath = cacheFilePath;
        }

        /// <summary>The window that owns the sign-in dialogs (kept as an object, so the class loads where WPF does not run).</summary>
        public static Window ParentWindowXaml { get => (Window)parentWindow; set => parentWindow = value; }
        static object parentWindow;

        public static ClientApplicationContext Create(string clientId, string cacheFilePath) => new ClientApplicationContext(cacheFilePath);

        public Task<M365Context> CreateM365ContextAsync(string[] scopes, bool isOneDrive) => Task.Run(() => new M365Context(SignIn()));

        public Task<TeamContext> CreateTeamContextAsync(string[] scopes) => Task.Run(() => new TeamContext(SignIn()));

        public Task<SPClaimsContext> CreateSharePointContextAsync(string url, string[] scopes) => Task.Run(() => SPClaimsContext.Create(url, SignIn().UserName));

        public Task<SPClaimsContext> CreateSharePointContextWithFullControlAsync(string url) => Task.Run(() => SPClaimsContext.Create(url, SignIn().UserName));

        /// <summary>The account of the token cache, else a new sign-in (the current user on the first host of the model) kept in the cache.</summary>
        internal TenantAccount SignIn()
        {
            if (!string.IsNullOrEmpty(cacheFilePath) && File.Exists(cacheFilePath))
            {
                try
                {
                    var cached = JsonConvert.DeserializeObject<TenantAccount>(File.ReadAllText(cacheFilePath));
                    if (cached?.Host != null && Directory.Exists(Path.Combine(SiteStore.Root, cached.Host))) return cached;
                }
                catch (JsonException) { }
            }
            var host = Directory.Exists(SiteStore.Root) ? Directory.GetDirectories(SiteStore.Root).Select(Path.GetFileName).OrderBy(h => h, StringComparer.OrdinalIgnoreCase).FirstOrDefault() : null;
            if (host == null) throw new InvalidOperationException("No tenant: the SharePoint stand-in's folder holds no site (" + SiteStore.RootVariable + ").");
            var account = new TenantAccount { Host = host, UserName = Environment.UserName };
            if (!string.IsNullOrEmpty(cacheFilePath))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(cacheFilePath)));
                File.WriteAllText(cacheFilePath, JsonConvert.SerializeObject(account));
            }
            return account;
        }
    }

    /// <summary>The signed-in account: the tenant's host folder and the user name.</summary>
    internal sealed class TenantAccount
    {
        public string Host { get; set; }
        public string UserName { get; set; }

        /// <summary>http://host (host folder "name_port": http://name:port).</summary>
        [JsonIgnore]
        public string RootSiteUrl
        {
            get
            {
                int port = Host.LastIndexOf('_');
                return port > 0 && int.TryParse(Host.Substring(port + 1), out int p) ? "http://" + Host.Substring(0, port) + ":" + p : "http://" + Host;
            }
        }

        [JsonIgnore]
        public Guid TenantId
        {
            get { using (var md5 = MD5.Create()) return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(Host.ToLowerInvariant()))); }
        }

        /// <summary>Every site collection of the tenant.</summary>
        public IEnumerable<SiteStore> Sites() => SiteStore.SiteUrls(RootSiteUrl).Select(SiteStore.Open).Where(s => s != null);
    }
}

namespace Pelvera.SharePoint.Core.OneDrive
{
    /// <summary>A Microsoft 365 connection: the tenant's URLs and Graph calls answered from the model.</summary>
    public class M365Context : ClaimsContext
    {
        static readonly Regex itemVersions = new Regex(@"^(?:v1\.0|beta)/sites/([^/]+)/lists/([^/]+)/items/(\d+)/versions", RegexOptions.IgnoreCase);

        internal M365Context(TenantAccount account)
        {
            Account = account;
            var sites = account.Sites().ToList();
            var admin = sites.FirstOrDefault(s => s.Site.ServerRelativeUrl == "/");
            AdminUrl = admin?.Url ?? account.RootSiteUrl;
            var user = admin == null ? null : SPClaimsContext.Create(admin.Url, account.UserName);
            IsAdmin = user == null || user.IsSiteAdmin;
            string personalPath = SPClaimsContext.PersonalSitePath(account.UserName);
            PersonalUrl = sites.FirstOrDefault(s => string.Equals(s.Site.ServerRelativeUrl, personalPath, StringComparison.OrdinalIgnoreCase))?.Url
                          ?? account.RootSiteUrl + personalPath;
        }

        internal TenantAccount Account { get; }
        public string UserName => Account.UserName;
        public string AdminUrl { get; }
        public string PersonalUrl { get; }
        public bool IsAdmin { get; }

        /// <summary>A Graph GET (path relative to the Graph root, e.g. v1.0/sites/{id}/lists/{id}/items/{id}/versions), answered as JSON from the model.</summary>
        public Task<string> GetResponseStringAsync(string path, CancellationToken cancellationToken) => Task.Run(() =>
        {
            var match = itemVersions.Match(path ?? string.Empty);
            if (match.Success)
            {
                var store = Account.Sites().FirstOrDefault(s => string.Equals(s.Site.Id.ToString(), match.Groups[1].Value, StringComparison.OrdinalIgnoreCase))
                            ?? throw new FileNotFoundException("Site does not exist: " + match.Groups[1].Value);
                var list = store.Site.AllWebs().SelectMany(w => w.Lists).FirstOrDefault(l => string.Equals(l.Id.ToString(), match.Groups[2].Value, StringComparison.OrdinalIgnoreCase))
                           ?? throw new FileNotFoundException("List does not exist: " + match.Groups[2].Value);
                var item = list.FindItem(int.Parse(match.Groups[3].Value)) ?? throw new FileNotFoundException("Item does not exist: " + match.Groups[3].Value);
                var versions = new JArray();
                versions.Add(Version(store.Site, item, item.VersionLabel, item.Modified, item.EditorId, item.Values));
                foreach (var v in item.Versions.AsEnumerable().Reverse()) versions.Add(Version(store.Site, item, v.VersionLabel, v.Created, v.CreatedById, v.Values));
                return new JObject { ["value"] = versions }.ToString();
            }
            throw new FileNotFoundException("The Graph stand-in does not answer " + path);
        }, cancellationToken);

        /// <summary>A version's fields: its own values (the item's content type and attachment flag; a file's check-in comment always, empty when none), and the system fields (the item's Author and Created hold for every version).</summary>
        static JObject Version(SiteData site, ItemData item, string label, DateTime modified, int editorId, IDictionary<string, object> values)
        {
            var fields = new JObject { ["ContentTypeId"] = item.ContentTypeId, ["Attachments"] = item.Attachments.Count > 0 };
            if (item.IsFile) fields["_CheckinComment"] = string.Empty;
            foreach (var value in values) fields[value.Key] = value.Value == null ? JValue.CreateNull() : JToken.FromObject(value.Value);
            fields["_UIVersionString"] = label;
            fields["Modified"] = modified.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ");
            fields["Created"] = item.Created.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ");
            fields["Author"] = item.AuthorId + ";#" + site.FindPrincipal(item.AuthorId)?.Title;
            fields["Editor"] = editorId + ";#" + site.FindPrincipal(editorId)?.Title;
            return new JObject { ["id"] = label, ["lastModifiedDateTime"] = fields["Modified"], ["fields"] = fields };
        }
    }
}
