// Part of the SharePoint stand-in: where a server-relative URL points in the site model (list and item).
namespace SharePointStandIn
{
    /// <summary>A place in the site model: a list and, unless the place is the list's root folder, an item (file or folder).</summary>
    public class Located
    {
        public ListData List { get; set; }
        public ItemData Item { get; set; }

        /// <summary>The place at a URL; null when the URL names no list (or no item below a list's root folder).</summary>
        public static Located At(SiteData site, string url)
        {
            var (_, list, item) = site.Locate(UrlUtil.ServerRelative(url));
            if (list == null) return null;
            if (item == null && !UrlUtil.SameUrl(list.RootFolderUrl, url)) return null;
            return new Located { List = list, Item = item };
        }

        public string ServerRelativeUrl => Item?.ServerRelativeUrl ?? List.RootFolderUrl;
    }
}
