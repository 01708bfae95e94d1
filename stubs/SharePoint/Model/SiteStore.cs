// Stands in for a SharePoint server's storage: loads a site collection from <root>/<host>/<site path>/site.json (+ file contents) and saves it back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace SharePointStandIn
{
    /// <summary>
    /// One site collection of the model. A site URL such as http://localhost/sites/demo maps to the folder
    /// &lt;Root&gt;/localhost/sites/demo/ (a port other than the default one: &lt;host&gt;_&lt;port&gt;), which holds site.json and the
    /// file contents that the JSON names by relative path. Open stores are shared in the process; Save writes site.json back.
    /// </summary>
    public sealed class SiteStore
    {
        public const string RootVariable = "SHAREPOINT_STANDIN_ROOT";
        public const string SiteFileName = "site.json";

        static readonly Dictionary<string, SiteStore> open = new Dictionary<string, SiteStore>(StringComparer.OrdinalIgnoreCase);
        static readonly JsonSerializerSettings jsonSettings = new JsonSerializerSettings
        {
            Formatting = Formatting.Indented,
            NullValueHandling = NullValueHandling.Ignore,
        };

        DateTime loadedWriteTime;

        SiteStore(string url, string folder)
        {
            Url = url;
            Folder = folder;
        }

        /// <summary>The folder that holds the hosts: SHAREPOINT_STANDIN_ROOT, else SharePointStandIn under the common program data folder.</summary>
        public static string Root
        {
            get
            {
                string root = Environment.GetEnvironmentVariable(RootVariable);
                return string.IsNullOrWhiteSpace(root)
                    ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SharePointStandIn")
                    : root;
            }
        }

        /// <summary>Absolute URL of the site collection, without a trailing slash.</summary>
        public string Url { get; }
        /// <summary>The site's folder on this machine.</summary>
        public string Folder { get; }
        public SiteData Site { get; private set; }

        /// <summary>The site collection at exactly this URL; null when the model holds none there.</summary>
        public static SiteStore Open(string siteUrl)
        {
            if (!TrySplit(siteUrl, out string baseUrl, out string path)) return null;
            return OpenAt(baseUrl, path);
        }

        /// <summary>The site collection that holds a URL (web, list, folder or file URL, or a web's _layouts/_api/_vti_bin path): the
        /// deepest one whose URL starts it; null when none, or when none of its webs and lists is there (SharePoint answers 404).</summary>
        public static SiteStore Find(string url)
        {
            if (!TrySplit(url, out string baseUrl, out string path)) return null;
            var segments = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            for (int n = segments.Count; n >= 0; n--)
            {
                var store = OpenAt(baseUrl, "/" + string.Join("/", segments.Take(n)));
                if (store != null) return store.Holds(path) ? store : null;
            }
            return null;
        }

        bool Holds(string path)
        {
            var (web, list, _) = Site.Locate(path);
            if (web == null) return false;
            string rest = UrlUtil.Trim(path).TrimEnd('/').Substring(UrlUtil.Trim(web.ServerRelativeUrl).TrimEnd('/').Length);
            return list != null || rest.Length == 0 || rest.StartsWith("/_");
        }

        /// <summary>Absolute URLs of every site collection the model holds on the host of the given URL.</summary>
        public static IEnumerable<string> SiteUrls(string anyUrlOnHost)
        {
            if (!TrySplit(anyUrlOnHost, out string baseUrl, out _)) yield break;
            string hostFolder = HostFolder(new Uri(baseUrl));
            if (!Directory.Exists(hostFolder)) yield break;
            foreach (var file in Directory.EnumerateFiles(hostFolder, SiteFileName, SearchOption.AllDirectories).OrderBy(f => f))
            {
                string rel = Path.GetDirectoryName(file).Substring(hostFolder.Length).Replace(Path.DirectorySeparatorChar, '/').Trim('/');
                yield return rel.Length == 0 ? baseUrl : baseUrl + "/" + rel;
            }
        }

        /// <summary>Writes the model back to site.json.</summary>
        public void Save()
        {
            lock (this)
            {
                Directory.CreateDirectory(Folder);
                string file = Path.Combine(Folder, SiteFileName);
                System.IO.File.WriteAllText(file, JsonConvert.SerializeObject(Site, jsonSettings));
                loadedWriteTime = System.IO.File.GetLastWriteTimeUtc(file);
            }
        }

        /// <summary>Full path on this machine of a content path relative to the site's folder.</summary>
        public string FullPath(string relativePath) =>
            Path.Combine(Folder, relativePath.Replace('/', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar));

        public byte[] ReadContent(string relativePath) =>
            string.IsNullOrEmpty(relativePath) ? new byte[0] : System.IO.File.ReadAllBytes(FullPath(relativePath));

        public Stream OpenContent(string relativePath) =>
            string.IsNullOrEmpty(relativePath) ? new MemoryStream() : System.IO.File.OpenRead(FullPath(relativePath));

        /// <summary>Stores file content in a new file under files/ and returns its path relative to the site's folder.</summary>
        public string WriteContent(string fileName, byte[] bytes)
        {
            string rel = "files/" + Guid.NewGuid().ToString("N") + Path.GetExtension(fileName ?? "");
            string full = FullPath(rel);
            Directory.CreateDirectory(Path.GetDirectoryName(full));
            System.IO.File.WriteAllBytes(full, bytes ?? new byte[0]);
            return rel;
        }

        /// <summary>Absolute URL of a server-relative URL on this site's host.</summary>
        public string AbsoluteUrl(string serverRelativeUrl)
        {
            var u = new Uri(Url);
            return u.GetLeftPart(UriPartial.Authority) + (serverRelativeUrl ?? "/");
        }

        static SiteStore OpenAt(string baseUrl, string path)
        {
            path = "/" + path.Trim('/');
            string folder = Path.Combine(HostFolder(new Uri(baseUrl)), path.Trim('/').Replace('/', Path.DirectorySeparatorChar));
            string file = Path.Combine(folder, SiteFileName);
            lock (open)
            {
                if (!System.IO.File.Exists(file))
                {
                    open.Remove(folder);
                    return null;
                }
                var writeTime = System.IO.File.GetLastWriteTimeUtc(file);
                if (open.TryGetValue(folder, out var store) && store.loadedWriteTime == writeTime) return store;
                store = new SiteStore(path == "/" ? baseUrl : baseUrl + path, folder);
                store.Site = JsonConvert.DeserializeObject<SiteData>(System.IO.File.ReadAllText(file), jsonSettings) ?? new SiteData();
                store.Site.ServerRelativeUrl = path;
                store.loadedWriteTime = writeTime;
                open[folder] = store;
                return store;
            }
        }

        static string HostFolder(Uri u) => Path.Combine(Root, u.IsDefaultPort ? u.Host : u.Host + "_" + u.Port);

        static bool TrySplit(string url, out string baseUrl, out string path)
        {
            baseUrl = path = null;
            if (string.IsNullOrWhiteSpace(url) || !Uri.TryCreate(url.Trim(), UriKind.Absolute, out var u)
                || (u.Scheme != Uri.UriSchemeHttp && u.Scheme != Uri.UriSchemeHttps)) return false;
            baseUrl = u.GetLeftPart(UriPartial.Authority);
            path = Uri.UnescapeDataString(u.AbsolutePath);
            return true;
        }
    }
}
