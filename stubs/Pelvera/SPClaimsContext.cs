// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.SPClaimsContext): a signed-in connection to a site of the SharePoint stand-in's model; its REST calls are answered from the model.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Newtonsoft.Json.Linq;
using Pelvera.SharePoint.Core.OneDrive;
using Pelvera.SharePoint.Core.Taxonomy.Models;
using SharePointStandIn;

namespace Pelvera.SharePoint.Core
{
    /// <summary>Base of the library's connections: disposing one ends it.</summary>
    public class ClaimsContext : IDisposable
    {
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>A connection to one web of a site collection, signed in as one user.</summary>
    public partial class SPClaimsContext : ClaimsContext
    {
        /// <summary>Name of the sign-in cookie: its value carries the user name (the stand-in has no token service).</summary>
        internal const string AuthCookieName = "FedAuth";

        static readonly XmlNamespaceManager defaultNamespaces = Atom.CreateNamespaces();
        string formDigest;

        internal SPClaimsContext(SiteStore store, WebData web, string userName)
        {
            Store = store;
            UserName = userName;
            var user = ResolvePrincipal(userName) as UserData;
            UserID = user?.Id ?? 0;
            IsSiteAdmin = user == null || user.IsSiteAdmin;
            Web = new SPWebCache(this, web);
            Site = new SPSiteCache(this);
            BaseAddress = new Uri(Web.Url);
            AccessToken = Convert.ToBase64String(Encoding.UTF8.GetBytes(userName ?? string.Empty));
        }

        internal SiteStore Store { get; }
        internal string UserName { get; }

        /// <summary>The last context created in this process.</summary>
        public static SPClaimsContext CurrentContext { get; private set; }
        /// <summary>The Microsoft 365 connection of the running job (set by the job).</summary>
        public static M365Context CurrentM365Context { get; set; }
        /// <summary>Prefixes of the REST answers: a (Atom), d (data), m (metadata).</summary>
        public static XmlNamespaceManager DefaultNamespaces => defaultNamespaces;
        /// <summary>A finished task, for callers with nothing to wait for.</summary>
        public static Task DelayTask => Task.CompletedTask;

        public SPWebCache Web { get; }
        public SPSiteCache Site { get; }
        public Uri BaseAddress { get; }
        public string AccessToken { get; }
        public int UserID { get; }
        /// <summary>An unknown sign-in name is let in as the site's administrator (plain sign-in stand-in); a known user keeps its flag.</summary>
        public bool IsSiteAdmin { get; }
        public SPVersionFamily Version => SPVersionFamily.ThreeSixtyFive;
        public string FullVersion => "16.0.0.0";
        public WebApiHandlerType ApiHandlerType => WebApiHandlerType.Rest;

        /// <summary>The site's users and groups as its user information list holds them.</summary>
        public Task<SPSiteUserInfoList> SiteUserInfoList => Task.FromResult(new SPSiteUserInfoList(this));

        #region Sign-in

        public static Task<SPClaimsContext> CreateContextAsync(string url, SPAuthenticationMode mode, CookieContainer cookies) =>
            Task.Run(() => Create(url, UserFromCookies(url, cookies)));

        public static Task<SPClaimsContext> CreateContextAsync(string url, SPAuthenticationMode mode, ICredentials credentials) =>
            Task.Run(() => Create(url, UserFromCredentials(url, credentials)));

        internal static SPClaimsContext Create(string url, string userName)
        {
            var store = SiteStore.Find(url) ?? throw new WebException("The remote server returned an error: (404) Not Found. " + url, WebExceptionStatus.ProtocolError);
            var web = store.Site.FindWebContaining(UrlUtil.ServerRelative(url)) ?? store.Site.RootWeb;
            var context = new SPClaimsContext(store, web, userName);
            CurrentContext = context;
            return context;
        }

        /// <summary>A sign-in cookie for the site; any credentials are accepted for a site the model holds.</summary>
        public static Cookie GetCookie(string url, SPAuthenticationMode mode, ICredentials credentials) =>
            SignInCookie(url, UserFromCredentials(url, credentials));

        /// <summary>Cookies of an interactive sign-in: the stand-in signs the current Windows user in; null when the model holds no site there.</summary>
        public static Task<CookieContainer> GetCookiesAsync(string url, bool interactive = true) =>
            Task.Run(() =>
            {
                if (SiteStore.Find(url) == null) return null;
                var container = new CookieContainer();
                container.Add(SignInCookie(url, Environment.UserName));
                return container;
            });

        internal static Cookie SignInCookie(string url, string userName)
        {
            if (SiteStore.Find(url) == null) throw new WebException("The remote server returned an error: (404) Not Found. " + url, WebExceptionStatus.ProtocolError);
            var uri = new Uri(url);
            return new Cookie(AuthCookieName, Convert.ToBase64String(Encoding.UTF8.GetBytes(userName ?? string.Empty)), "/", uri.Host);
        }

        static string UserFromCookies(string url, CookieContainer cookies)
        {
            var cookie = cookies?.GetCookies(new Uri(url))[AuthCookieName];
            if (cookie == null) return Environment.UserName;
            try { return Encoding.UTF8.GetString(Convert.FromBase64String(cookie.Value)); }
            catch (FormatException) { return cookie.Value; }
        }

        static string UserFromCredentials(string url, ICredentials credentials)
        {
            var nc = credentials?.GetCredential(new Uri(url), "Basic");
            if (nc == null || string.IsNullOrEmpty(nc.UserName)) return Environment.UserName;
            return string.IsNullOrEmpty(nc.Domain) ? nc.UserName : nc.Domain + "\\" + nc.UserName;
        }

        #endregion

        /// <summary>A user or group by login name, e-mail, claims suffix (i:0#.f|membership|x) or account part (DOMAIN\x); null when none.</summary>
        internal PrincipalData ResolvePrincipal(string name)
        {
            if (string.IsNullOrWhiteSpace(name)) return null;
            var site = Store.Site;
            // The account follows the claim prefix; one qualified by a domain (contoso\ann) is found in that domain only.
            string account = name.Substring(name.LastIndexOf('|') + 1);
            bool qualified = account.Contains("\\");
            bool Match(string value) =>
                !string.IsNullOrEmpty(value) && (string.Equals(value, name, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(value, account, StringComparison.OrdinalIgnoreCase)
                    || value.EndsWith("|" + account, StringComparison.OrdinalIgnoreCase)
                    || (!qualified && value.EndsWith("\\" + account, StringComparison.OrdinalIgnoreCase)));
            return (PrincipalData)site.Users.FirstOrDefault(u => Match(u.LoginName) || Match(u.Email))
                   ?? (PrincipalData)site.Groups.FirstOrDefault(g => Match(g.LoginName) || Match(g.Title))
                   ?? site.Users.FirstOrDefault(u => string.Equals(u.Title, name, StringComparison.OrdinalIgnoreCase));
        }

        public Task<SPUserQueryResult> QueryUserIDAsync(string name) => Task.Run(() =>
        {
            var principal = ResolvePrincipal(name);
            if (principal == null) return new SPUserQueryResult { Status = SPUserQueryResultStatus.NotFound, Name = name, PrincipalType = SPPrincipalType.UnresolvedUser };
            return new SPUserQueryResult
            {
                Status = SPUserQueryResultStatus.Found,
                UserId = principal.Id,
                Name = principal.LoginName,
                PrincipalType = (SPPrincipalType)principal.PrincipalType,
            };
        });

        public Task<SPWebCache> GetWebAsync(string url) => Task.Run(() =>
        {
            var web = Store.Site.FindWeb(UrlUtil.ServerRelative(url)) ?? Store.Site.FindWebContaining(UrlUtil.ServerRelative(url))
                      ?? throw new FileNotFoundException("Web does not exist: " + url);
            return new SPWebCache(this, web);
        });

        #region REST

        /// <summary>The form digest a write request carries; valid for this context.</summary>
        public Task<string> GetFormDigestAsync()
        {
            if (formDigest == null)
            {
                using (var sha = SHA256.Create())
                {
                    var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Store.Url + "|" + UserName + "|" + Guid.NewGuid()));
                    formDigest = "0x" + BitConverter.ToString(hash).Replace("-", "") + "," + DateTime.UtcNow.ToString("dd MMM yyyy HH:mm:ss -0000");
                }
            }
            return Task.FromResult(formDigest);
        }

        /// <summary>Keeps the digest a response hands back (X-RequestDigest) for later posts.</summary>
        public void CacheFormDigestIfAvailable(HttpResponseMessage response)
        {
            if (response != null && response.Headers.TryGetValues("X-RequestDigest", out var values)) formDigest = values.FirstOrDefault() ?? formDigest;
        }

        /// <summary>Nothing throttles the stand-in: returns at once.</summary>
        public static void WaitIfThrottled() { }

        /// <summary>A GET of a REST endpoint (server-relative or absolute URL), answered from the model in Atom form.</summary>
        public Task<XPathDocument> GetDocumentAsyncWithRetry(string endpoint) => Task.Run(() =>
        {
            var answer = RestService.Get(this, endpoint) ?? throw new WebException("The remote server returned an error: (404) Not Found. " + endpoint, WebExceptionStatus.ProtocolError);
            using (var reader = answer.CreateReader()) return new XPathDocument(reader);
        });

        /// <summary>A POST to a REST endpoint, answered from the model; an endpoint the model does not answer gives 404.</summary>
        public async Task<HttpResponseMessage> PostAsync(string requestUri, HttpContent content)
        {
            string body = content == null ? string.Empty : await content.ReadAsStringAsync();
            var answer = RestService.Post(this, requestUri, body);
            if (answer == null) return new HttpResponseMessage(HttpStatusCode.NotFound) { Content = new StringContent(string.Empty) };
            var response = new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(answer.ToString(), Encoding.UTF8, "application/atom+xml") };
            response.Headers.Add("X-RequestDigest", await GetFormDigestAsync());
            return response;
        }

        /// <summary>The content at url (a file, file version or attachment, server-relative or absolute); the file at serverRelativeUrl when url names none.</summary>
        public Task<HttpResponseMessage> DownloadFileContentAsync(string serverRelativeUrl, string url, HttpCompletionOption option, CancellationToken cancellationToken) => Task.Run(() =>
        {
            var path = ContentPath(url) ?? ContentPath(serverRelativeUrl);
            if (path == null) return new HttpResponseMessage(HttpStatusCode.NotFound) { Content = new StringContent(string.Empty) };
            return new HttpResponseMessage(HttpStatusCode.OK) { Content = new StreamContent(Store.OpenContent(path)) };
        }, cancellationToken);

        /// <summary>Writes a document below a web (versionId -1: the current one) to the stream; false when the model holds no such document.</summary>
        public bool DownloadDocument(string webUrl, string webRelativeUrl, bool binary, string versionId, Stream output)
        {
            string serverRelative = UrlUtil.Combine(UrlUtil.ServerRelative(webUrl), HttpUtility.UrlDecode(webRelativeUrl));
            string path = versionId == "-1" || string.IsNullOrEmpty(versionId) ? ContentPath(serverRelative) : ContentPath(UrlUtil.ServerRelative(webUrl) + "/_vti_history/" + versionId + "/" + webRelativeUrl);
            if (path == null) return false;
            using (var content = Store.OpenContent(path)) content.CopyTo(output);
            return true;
        }

        /// <summary>Path (in the site's folder) of the content at a URL: a file, a version (_vti_history/&lt;id&gt;/…) or an attachment (…/Attachments/&lt;id&gt;/&lt;name&gt;).</summary>
        internal string ContentPath(string url)
        {
            if (string.IsNullOrEmpty(url)) return null;
            string path = UrlUtil.ServerRelative(url.Split('?')[0]);
            var site = Store.Site;
            int history = path.IndexOf("/_vti_history/", StringComparison.OrdinalIgnoreCase);
            if (history >= 0)
            {
                string webUrl = path.Substring(0, history);
                var rest = path.Substring(history + "/_vti_history/".Length).Split(new[] { '/' }, 2);
                if (rest.Length < 2 || !int.TryParse(rest[0], out int versionId)) return null;
                var located = site.Locate(UrlUtil.Combine(webUrl.Length == 0 ? "/" : webUrl, rest[1]));
                return located.Item?.Versions.FirstOrDefault(v => v.VersionId == versionId)?.FilePath;
            }
            var (web, list, item) = site.Locate(path);
            if (item != null) return item.IsFile ? item.FilePath : null;
            if (list != null)
            {
                foreach (var listItem in list.Items)
                {
                    var attachment = listItem.Attachments.FirstOrDefault(a => UrlUtil.SameUrl(Schema.AttachmentUrl(list, listItem, a), path));
                    if (attachment != null) return attachment.FilePath;
                }
            }
            return null;
        }

        #endregion

        #region Taxonomy

        /// <summary>Store, group and set of each term set id the model's term store holds.</summary>
        public Task<List<TaxonomyDetails>> GetTaxonomyDetailsAsync(IEnumerable<string> termSetIds) => Task.Run(() =>
        {
            var store = Store.Site.TermStore;
            var details = new List<TaxonomyDetails>();
            foreach (var id in termSetIds ?? Enumerable.Empty<string>())
            {
                if (!Guid.TryParse(id, out var setId)) continue;
                foreach (var group in store.Groups)
                {
                    var set = group.TermSets.FirstOrDefault(s => s.Id == setId);
                    if (set == null) continue;
                    details.Add(new TaxonomyDetails
                    {
                        TermStoreName = store.Name, TermStoreId = store.Id.ToString(),
                        TaxonomyGroupName = group.Name, TaxonomyGroupId = group.Id.ToString(),
                        TermSetName = set.Name, TermSetId = set.Id.ToString(),
                    });
                }
            }
            return details;
        });

        /// <summary>A term set with its terms in the taxonomy web service's form: Container/TermStore/TS (a9 id, a12 name) and T (a9 id) with TL labels (a32).</summary>
        public Task<string> GetAllTermsAsync(SPWebCache web, string termStoreId, string termSetId) => Task.Run(() =>
        {
            var store = Store.Site.TermStore;
            Guid.TryParse(termSetId, out var setId);
            var set = store.FindTermSet(setId) ?? throw new FileNotFoundException("Term set does not exist: " + termSetId);
            var group = store.Groups.First(g => g.TermSets.Contains(set));
            return new XElement("Container",
                new XElement("TermStore",
                    new XElement("TS", new XAttribute("a9", set.Id), new XAttribute("a12", set.Name ?? ""), new XAttribute("a11", set.Description ?? ""),
                        new XAttribute("a68", group.Id), new XAttribute("a67", group.Name ?? "")),
                    Terms(set.Terms, set, null))).ToString(SaveOptions.DisableFormatting);
        });

        static IEnumerable<XElement> Terms(IEnumerable<TermData> terms, TermSetData set, TermData parent)
        {
            foreach (var term in terms)
            {
                yield return new XElement("T", new XAttribute("a9", term.Id), new XAttribute("a25", parent?.Id.ToString() ?? ""),
                    new XElement("LS", new XElement("TL", new XAttribute("a32", term.Name ?? ""), new XAttribute("a31", "true"))),
                    new XElement("TMs", new XElement("TM", new XAttribute("a24", set.Id), new XAttribute("a12", set.Name ?? ""))));
                foreach (var child in Terms(term.Terms, set, term)) yield return child;
            }
        }

        #endregion
    }

    /// <summary>The result of resolving a user name on a site.</summary>
    public class SPUserQueryResult
    {
        public SPUserQueryResultStatus Status { get; set; }
        public int UserId { get; set; }
        public string Name { get; set; }
        public SPPrincipalType PrincipalType { get; set; }
    }
}

namespace Pelvera.SharePoint.Core.Taxonomy.Models
{
    /// <summary>Where a term set lives: store, group and set (the attributes an archive's Taxonomy.xml keeps).</summary>
    public class TaxonomyDetails
    {
        [System.Xml.Serialization.XmlAttribute] public string TermStoreName { get; set; }
        [System.Xml.Serialization.XmlAttribute] public string TermStoreId { get; set; }
        [System.Xml.Serialization.XmlAttribute] public string TaxonomyGroupName { get; set; }
        [System.Xml.Serialization.XmlAttribute] public string TaxonomyGroupId { get; set; }
        [System.Xml.Serialization.XmlAttribute] public string TermSetName { get; set; }
        [System.Xml.Serialization.XmlAttribute] public string TermSetId { get; set; }
    }
}
