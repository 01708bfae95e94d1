using Core.Utilities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace Core.Settings
{
    /// <summary>
    /// Class to Host Recent Url
    /// </summary>
    [Serializable]
    [XmlType("RecentSiteUrlSettings", Namespace = "http://schemas.softwarevendor.example/dockitarchiver/RecentSiteUrlSettings/")]
    public class RecentSiteUrl
    {
        public static readonly string RECENT_SITE_URL = "RecentUrls.xml";
        [XmlArray("RecentSiteUrls")]
        [XmlArrayItem("RecentSiteUrl")]
        public List<RecentSiteItem> RecentSites = new List<RecentSiteItem>();

        [XmlArray("RecentSourceUrls")]
        [XmlArrayItem("RecentSourceUrl")]
        public List<RecentSourceSiteItem> RecentSourceSites = new List<RecentSourceSiteItem>();


        /// <summary>
        /// Save data to file.
        /// </summary>
        public Task SaveAsync()
        {
            if (!Directory.Exists(Product.SettingsFolder))
                Directory.CreateDirectory(Product.SettingsFolder);

            string recenturl = Path.Combine(Product.SettingsFolder, RECENT_SITE_URL);

            return XmlSerializationManager<RecentSiteUrl>.SerializeAsync(this, recenturl);
        }

        /// <summary>
        /// Loads data from file.
        /// </summary>
        /// <returns>Object</returns>
        public static Task<RecentSiteUrl> LoadProjectAsync(string name)
        {
            return XmlSerializationManager<RecentSiteUrl>.DeserializeAsync(name);
        }
    }

    /// <summary>
    /// Class to Host Site URLs for Selection of Drop Down
    /// </summary>
    public class RecentSiteItem
    {
        public string SiteName { get; set; }
        public string SiteUrl { get; set; }

        public string SourceSiteName { get; set; }
        public string SourceSiteUrl { get; set; }
    }

    /// <summary>
    /// Class to Host Site URLs for Selection of Drop Down
    /// </summary>
    [Serializable]
    public class RecentSourceSiteItem
    {
        public string SiteName { get; set; }
        public string SiteUrl { get; set; }
    }
}
