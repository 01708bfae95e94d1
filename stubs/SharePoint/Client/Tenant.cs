// Stands in for the SharePoint Online tenant administration API (Microsoft.Online.SharePoint.TenantAdministration): lists the site collections the model holds on the host.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Client;
using SharePointStandIn;

namespace Microsoft.Online.SharePoint.TenantAdministration
{
    public class Tenant
    {
        readonly ClientContext context;

        public Tenant(ClientContext context)
        {
            this.context = context;
        }

        /// <summary>The site collections on the context's host (personal sites, under /personal/, as the filter says).</summary>
        public SPOSitePropertiesEnumerable GetSitePropertiesFromSharePointByFilters(SPOSitePropertiesEnumerableFilter speFilter) =>
            new SPOSitePropertiesEnumerable(context, speFilter ?? new SPOSitePropertiesEnumerableFilter());
    }

    public class SPOSitePropertiesEnumerableFilter
    {
        public PersonalSiteFilter IncludePersonalSite { get; set; }
        public string Template { get; set; }
        /// <summary>Where a page starts: the NextStartIndexFromSharePoint of the page before it, or null for the first.</summary>
        public string StartIndex { get; set; }
    }

    public enum PersonalSiteFilter
    {
        Include = 1,
        Exclude = 2,
    }

    public class SPOSitePropertiesEnumerable : ClientObjectCollection<SiteProperties, SiteProperties>
    {
        /// <summary>The most site collections one page holds.</summary>
        internal const int PageSize = 300;

        readonly string[] nextStartIndex;

        internal SPOSitePropertiesEnumerable(ClientContext context, SPOSitePropertiesEnumerableFilter filter) : this(context, filter, new string[1]) { }

        SPOSitePropertiesEnumerable(ClientContext context, SPOSitePropertiesEnumerableFilter filter, string[] nextStartIndex) : base(context, () => ReadPage(context, filter, nextStartIndex))
        {
            this.nextStartIndex = nextStartIndex;
        }

        /// <summary>Where the next page starts, or null when this page is the last.</summary>
        public string NextStartIndexFromSharePoint => nextStartIndex[0];

        internal override SiteProperties Member(Func<SiteProperties> find, string describe) => find();

        static List<SiteProperties> ReadPage(ClientContext context, SPOSitePropertiesEnumerableFilter filter, string[] nextStartIndex)
        {
            var sites = Read(context, filter);
            int start = string.IsNullOrEmpty(filter.StartIndex) ? 0 : int.Parse(filter.StartIndex);
            nextStartIndex[0] = start + PageSize < sites.Count ? (start + PageSize).ToString() : null;
            return sites.Skip(start).Take(PageSize).ToList();
        }

        static List<SiteProperties> Read(ClientContext context, SPOSitePropertiesEnumerableFilter filter)
        {
            var sites = new List<SiteProperties>();
            foreach (string url in SiteStore.SiteUrls(context.Url))
            {
                bool personal = url.IndexOf("/personal/", StringComparison.OrdinalIgnoreCase) >= 0;
                if (personal && filter.IncludePersonalSite != PersonalSiteFilter.Include) continue;
                var store = SiteStore.Open(url);
                if (store == null) continue;
                var web = store.Site.RootWeb;
                if (!string.IsNullOrEmpty(filter.Template) && !string.Equals(web.WebTemplate, filter.Template, StringComparison.OrdinalIgnoreCase)) continue;
                sites.Add(new SiteProperties { Url = url, Title = web.Title, Description = web.Description });
            }
            return sites;
        }
    }

    public class SiteProperties
    {
        public string Url { get; internal set; }
        public string Title { get; internal set; }
        public string Description { get; internal set; }
    }
}
