using Core.Archive.Models;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using Microsoft.SharePoint.Client.Taxonomy;
using Newtonsoft.Json.Linq;
using SharePoint.Helpers;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;

namespace Core.Archive
{
    /// <summary>
    /// 	Represents the web site properties.
    /// </summary>
    public class ArchiveWebCache : ArchiveElementBase
    {
        private readonly WebPropertiesBase _WebResponse;
        private WebMetadataSettings _webMetadataSettings;
        private AsyncLazy<String> _SiteId;
        private AsyncLazy<List<ArchiveWebCache>> _SubWebs;
        private AsyncLazy<List<ArchiveListCache>> _AllLists;
        private AsyncLazy<ArchiveSiteUserInformationCache> _SiteUserInformation;
        private AsyncLazy<List<ArchiveContentTypeCache>> _ContentTypeInformation;

        /// <summary>
        /// 	Creates a new instance of archive web.
        /// </summary>
        /// <param name="elementFolderPath"> The folder path of the content. </param>
        private ArchiveWebCache(String elementFolderPath) : base(elementFolderPath, ArchiveElementType.Web)
        {
            // Each lazy runs its loader on first access of the matching property, not during
            // construction. PublicationOnly lets concurrent first callers each run the loader, and
            // the first result to finish is the one kept. A loader that throws is not cached, but
            // every loader here catches and logs its own errors, so a failed load is stored as an
            // empty or partial result.
            _SiteId = new AsyncLazy<String>(() =>
            {
                return GetSiteInfoAsync();
            }, LazyThreadSafetyMode.PublicationOnly);

            _SubWebs = new AsyncLazy<List<ArchiveWebCache>>(() =>
            {
                return this.GetSubWebsAsync();
            }, LazyThreadSafetyMode.PublicationOnly);

            _AllLists = new AsyncLazy<List<ArchiveListCache>>(() =>
            {
                return this.GetAllListsAsync();
            }, LazyThreadSafetyMode.PublicationOnly);

            _SiteUserInformation = new AsyncLazy<ArchiveSiteUserInformationCache>(() =>
            {
                return this.GetSiteUserInformationsAsync();
            }, LazyThreadSafetyMode.PublicationOnly);

            _ContentTypeInformation = new AsyncLazy<List<ArchiveContentTypeCache>>(() =>
            {
                return this.GetContentTypesAsync();
            }, LazyThreadSafetyMode.PublicationOnly);
        }

        /// <summary>
        /// 	Creates a new instance of archive web.
        /// </summary>
        /// <param name="elementFolderPath"> The folder path of the content. </param>
        /// <param name="navigator"> The navigator which contains the rest web properties. </param>
        /// <param name="webMetadataSettings"> The WebMetadataSettings model. </param>
        private ArchiveWebCache
            (String elementFolderPath, XPathNavigator navigator, WebMetadataSettings webMetadataSettings) :
            this(elementFolderPath)
        {
            // The protocol in these settings decides how ContentTypes.xml is parsed later, and the
            // settings are handed to the user information cache.
            _webMetadataSettings = webMetadataSettings;
            // Properties are parsed once here. Title, Url, ID and the other property getters only
            // read the stored fields.
            _WebResponse = new RestWebProperties(this, navigator);
        }

        /// <summary>
        /// 	Creates a new instance of archive web.
        /// </summary>
        /// <param name="elementFolderPath"> The folder path of the content. </param>
        /// <param name="docElement"> The element which contain soap web xml. </param>
        /// <param name="webMetadataSettings"> The WebMetadataSettings model. </param>
        public ArchiveWebCache
            (String elementFolderPath, XmlElement docElement, WebMetadataSettings webMetadataSettings) : this(elementFolderPath)
        {
            this._webMetadataSettings = webMetadataSettings;
            _WebResponse = new SoapResponseHandler(this, docElement);
        }

        /// <summary>
        ///     Gets the siteId based on property
        /// </summary>
        private async Task<String> GetSiteInfoAsync()
        {
            // The file read and XML parse run on a pool thread, not the caller's.
            return await Task.Run(() =>
            {
                try
                {
                    var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                    var filePath = Path.Combine(ElementFolderPath, @"Site.xml");
                    var file = fileSystemTraversor.CreateFileCache(filePath);
                    // A missing Site.xml, a missing d:Id node and any exception all give
                    // String.Empty, so callers must treat an empty id as unknown.
                    if (file.Exists)
                    {
                        using (var stream = file.OpenRead())
                        {
                            var doc = new XPathDocument(stream);
                            return doc.CreateNavigator().SelectSingleNode("//m:properties/d:Id", SPClaimsContext.DefaultNamespaces)?.Value ?? String.Empty;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The exception is logged and swallowed, so the method falls through to return
                    // String.Empty.
                    ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", "GetSiteInfoAsync", ex.Message);
                }

                return String.Empty;
            });
        }

        /// <summary>
        /// 	Gets the sub webs.
        /// </summary>
        /// <value> The sub webs. </value>
        public Task<List<ArchiveWebCache>> SubWebs => _SubWebs.Value;

        /// <summary>
        ///     Gets the siteId.
        /// </summary>
        public Task<String> SiteId => _SiteId.Value;

        /// <summary>
        /// 	Gets the all lists.
        /// </summary>
        /// <value> The all lists. </value>
        public Task<List<ArchiveListCache>> AllLists => _AllLists.Value;

        /// <summary>
        /// 	Gets the site user information.
        /// </summary>
        /// <value> The site user information. </value>
        public Task<ArchiveSiteUserInformationCache> SiteUserInfoCache => _SiteUserInformation.Value;

        /// <summary>
        /// 	Gets the content types.
        /// </summary>
        /// <value> The content types. </value>
        public Task<List<ArchiveContentTypeCache>> ContentTypeInfoCache => _ContentTypeInformation.Value;

        /// <summary>
        /// 	Gets the title.
        /// </summary>
        /// <value> The title. </value>
        public String Title => _WebResponse.WebTitle;

        /// <summary>
        /// 	Gets the UIversion.
        /// </summary>
        /// <value> The UIversion. </value>
        public String UIVersion => _WebResponse.UiVersion;

        /// <summary>
        /// 	Gets the LastItemModifiedDate.
        /// </summary>
        /// <value> The LastItemModifiedDate. </value>
        public String LastItemModifiedDate => _WebResponse.LastItemModified;

        /// <summary>
        /// 	Gets the url.
        /// </summary>
        /// <value> The url. </value>
        public String Url => _WebResponse.WebUrl;

        /// <summary>
        /// 	Gets the server relative url.
        /// </summary>
        /// <value> The server relative url. </value>
        public String ServerRelativeUrl => _WebResponse.ServerRelativePath;

        /// <summary>
        /// 	Gets the ID.
        /// </summary>
        /// <value> The ID.  </value>
        public Guid ID => _WebResponse.WebId;

        /// <summary>
        /// 	Gets the template.
        /// </summary>
        /// <value> The template. </value>
        public String WebTemplate => _WebResponse.WebTemplateName;

        /// <summary>
        /// 	Carefully loads web's sub webs.
        /// </summary>
        /// <returns> Task. </returns>
        private async Task<List<ArchiveWebCache>> GetSubWebsAsync()
        {
            var subWebs = new List<ArchiveWebCache>();

            try
            {
                var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                // ElementFolderPath is the ".config" folder. Stripping the last extension gives
                // the sibling content folder, for example "Web1.config" becomes "Web1". If the
                // path contains no ".", Substring gets -1 and throws. That is caught below, and
                // the result is an empty list.
                var folderPath = ElementFolderPath.Substring(0, ElementFolderPath.LastIndexOf("."));
                // Sub-web folders and list folders both match "*.config". Only folders that hold a
                // Web.xml are treated as sub-webs here.
                foreach (var subFolder in fileSystemTraversor.EnumerateDirectories(folderPath, "*.config"))
                {
                    var webFilePath = Path.Combine(subFolder.FullName, "Web.xml");
                    if (fileSystemTraversor.CreateFileCache(webFilePath).Exists)
                    {
                        // Sub-webs load one after another. A folder that fails to load yields null
                        // and is skipped, so one bad sub-web doesn't drop the others.
                        var subWeb = await CreateCache(subFolder);
                        if (subWeb != null)
                        {
                            subWebs.Add(subWeb);
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                // An exception during enumeration stops the loop, but sub-webs already added are
                // still returned.
                ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", "GetSubWebsAsync",
                    ex.Message);
            }

            return subWebs;
        }

        /// <summary>
        /// 	Creates the cache.
        /// </summary>
        /// <param name="webConfigFolder"> The web config folder. </param>
        /// <returns> Archive web cache. </returns>
        public static async Task<ArchiveWebCache> CreateCache(FileSystemInfoCache webConfigFolder)
        {
            // Anything that is not a ".config" directory returns null without touching the disk.
            if (webConfigFolder.IsDirectory && webConfigFolder.Name.EndsWith(".config"))
            {
                try
                {
                    var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                    var metadataConfigFilePath = Path.Combine(webConfigFolder.FullName, "Web.xml.metadata");
                    var webConfigFilePath = Path.Combine(webConfigFolder.FullName, "Web.xml");
                    var webConfigFileCache = fileSystemTraversor.CreateFileCache(webConfigFilePath);

                    if (webConfigFileCache.Exists)
                    {
                        using (var stream = webConfigFileCache.OpenRead())
                        {
                            // Web.xml.metadata sits next to Web.xml. Its protocol name is compared
                            // case-sensitively, and any value other than "Rest" or "Soap" falls
                            // through to return null.
                            var settings = await Core.Archive.Models.WebMetadataSettings.LoadProjectAsync(metadataConfigFilePath);
                            if (settings.ServerProtocolName == "Rest")
                            {
                                var doc = new XPathDocument(stream);
                                // If no m:properties node exists, navigator is null. Property
                                // loading then fails inside its own try, and the web is created
                                // with default property values.
                                var navigator = doc.CreateNavigator().SelectSingleNode("//m:properties", SPClaimsContext.DefaultNamespaces);
                                return (new ArchiveWebCache(webConfigFolder.FullName, navigator, settings));
                            }
                            else if (settings.ServerProtocolName == "Soap")
                            {
                                var webXmlDoc = new XmlDocument();
                                webXmlDoc.Load(stream);
                                var element = webXmlDoc.DocumentElement;
                                // Exceptions raised while the SOAP properties are parsed, such as
                                // a malformed Id, are not caught in the handler. They reach
                                // the catch below, and no cache is created.
                                return (new ArchiveWebCache(webConfigFolder.FullName, element, settings));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", "CreateCacheAsync", webConfigFolder.FullName, ex.Message);
                }
            }

            // Null means a non-config folder, a missing Web.xml, an unknown protocol or a load
            // error. Callers must check for it.
            return null;
        }

        /// <summary>
        /// 	Carefully loads web's lists.
        /// </summary>
        /// <returns> Task. </returns>
        private async Task<List<ArchiveListCache>> GetAllListsAsync()
        {
            var allListChaches = new List<ArchiveListCache>();

            try
            {
                var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                // This is the same sibling-folder rule as for sub-webs. Every "*.config" folder is
                // offered to the list factory, and null results are skipped.
                var foldePath = ElementFolderPath.Substring(0, ElementFolderPath.LastIndexOf("."));
                foreach (var subFolder in fileSystemTraversor.EnumerateDirectories(foldePath, "*.config"))
                {
                    var listChache = await ArchiveListCache.CreateCache(subFolder, this);
                    if (listChache != null)
                    {
                        allListChaches.Add(listChache);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", "GetAllListsAsync", ex.Message);
            }

            return allListChaches;
        }

        /// <summary>
        /// 	Carefully load web's user informations.
        /// </summary>
        /// <returns> Task. </returns>
        private async Task<ArchiveSiteUserInformationCache> GetSiteUserInformationsAsync()
        {
            // The cache is built before the try so that a usable object is returned even when its
            // inner load fails.
            var cache = new ArchiveSiteUserInformationCache(this, this._webMetadataSettings);
            try
            {
                // Awaiting here surfaces load failures so they are logged under this class. The
                // returned cache may then hold no user data.
                await cache.SiteUserInfoCache;
            }
            catch (Exception ex)
            {
                ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", 
                                                                        "GetSiteUserInformationsAsync", ex.Message);
            }

            return cache;
        }

        /// <summary>
        /// 	Carefully load web's content types.
        /// </summary>
        /// <returns> Task. </returns>
        private Task<List<ArchiveContentTypeCache>> GetContentTypesAsync()
        {
            var contentTypeCaches = new List<ArchiveContentTypeCache>();

            try
            {
                var fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                var contentFilePath = Path.Combine(ElementFolderPath, "ContentTypes.xml");
                var contentXmlFile = fileSystemTraversor.CreateFileCache(contentFilePath);

                if (contentXmlFile.Exists)
                {
                    using (var stream = contentXmlFile.OpenRead())
                    {
                        // The protocol comparison is case-sensitive. Any other value reads no
                        // content types and returns an empty list.
                        if (_webMetadataSettings.ServerProtocolName == "Rest")
                        {
                            var doc = new XPathDocument(stream);
                            var navigator = doc.CreateNavigator();
                            XPathNodeIterator settingsNavigator = navigator.Select("//m:properties", SPClaimsContext.DefaultNamespaces);
                            // One content type is created per m:properties node. This branch has
                            // no per-item guard, so an exception stops at the failing node and
                            // keeps those added before it.
                            foreach (XPathNavigator subSettingsNavigator in settingsNavigator)
                            {
                                var cache = new ArchiveContentTypeCache(this, subSettingsNavigator);
                                contentTypeCaches.Add(cache);
                            }
                        }
                        else if (_webMetadataSettings.ServerProtocolName == "Soap")
                        {
                            var doc = new XmlDocument();
                            doc.Load(stream);
                            var contentTypes = doc.GetElementsByTagName("ContentType");
                            foreach (XmlElement contentTypeNode in contentTypes)
                            {
                                // In this branch each element is guarded on its own, so a
                                // malformed content type is logged and skipped while the rest
                                // still load.
                                try
                                {
                                    var cache = new ArchiveContentTypeCache(this, contentTypeNode);
                                    contentTypeCaches.Add(cache);
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache-Inner",
                                                                        "GetContentTypesAsync", ex.Message);
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache", "GetContentTypesAsync", ex.Message);
            }

            return Task.FromResult(contentTypeCaches);
        }

        /// <summary>
        /// Represents an object which loads the web properties.
        /// </summary>
        private interface IPropertiesLoader<T> where T : class
        {
            /// <summary>
            /// Loads the behavior specific properties.
            /// </summary>
            /// <param name="document">The source of the properties.</param>
            void LoadProperties(T document);
        }

        /// <summary>
        /// Represents the web properties.
        /// </summary>
        private abstract class WebPropertiesBase
        {
            protected internal Guid WebId;
            protected internal String WebTitle;
            protected internal String UiVersion;
            protected internal String LastItemModified;
            protected internal String WebUrl;
            protected internal String ServerRelativePath;
            protected internal String WebTemplateName;
            protected internal String AdditionalInfo;
            protected readonly ArchiveWebCache owner;

            /// <summary>
            /// Initializes a new instance of the <see cref="WebPropertiesBase"/> class.
            /// </summary>
            /// <param name="c">The archive web cache.</param>
            protected WebPropertiesBase(ArchiveWebCache c) =>
                owner = c;
        }

        /// <summary>
        /// This class reads web properties from a REST m:properties node. Values are read as child
        /// d: elements.
        /// </summary>
        private sealed class RestWebProperties : WebPropertiesBase, IPropertiesLoader<XPathNavigator>
        {
            public RestWebProperties(ArchiveWebCache c, XPathNavigator propertiesNavigator) : base(c)
            {
                LoadProperties(propertiesNavigator);
            }

            /// <summary>
            /// Loads the behavior specific properties.
            /// </summary>
            /// <param name="propertiesNavigator">The properties navigator.</param>
            public void LoadProperties(XPathNavigator propertiesNavigator)
            {
                try
                {
                    // Fields are assigned in this order. If one lookup or the Guid parse throws,
                    // the fields assigned before it keep their values, and the rest stay null,
                    // with WebId left as Guid.Empty.
                    WebId = new Guid(propertiesNavigator.SelectSingleNode("d:Id", SPClaimsContext.DefaultNamespaces).EnsureAvailability("ID").GetNodeValueOrEmpty());
                    WebUrl = propertiesNavigator.SelectSingleNode("d:Url", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Url").GetNodeValueOrEmpty();
                    ServerRelativePath = propertiesNavigator.SelectSingleNode("d:ServerRelativeUrl", SPClaimsContext.DefaultNamespaces).EnsureAvailability("ServerRelativeUrl").GetNodeValueOrEmpty();
                    WebTitle = propertiesNavigator.SelectSingleNode("d:Title", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Title").GetNodeValueOrEmpty();
                    UiVersion = propertiesNavigator.SelectSingleNode("d:UIVersion", SPClaimsContext.DefaultNamespaces).EnsureAvailability("UIVersion").GetNodeValueOrEmpty();
                    WebTemplateName = propertiesNavigator.SelectSingleNode("d:WebTemplate", SPClaimsContext.DefaultNamespaces).EnsureAvailability("WebTemplate").GetNodeValueOrEmpty();
                    LastItemModified = propertiesNavigator.SelectSingleNode("d:LastItemModifiedDate", SPClaimsContext.DefaultNamespaces).EnsureAvailability("LastItemModifiedDate").GetNodeValueOrEmpty();
                }
                catch (Exception ex)
                {
                    // Errors are logged, not rethrown, so the web is still created with partial
                    // properties.
                    ErrorLogger.ConfiguredLogger().WriteError(Guid.Empty, "ArchiveWebCache.RestHandler", "LoadProperties", ex.Message);
                }
            }
        }

        /// <summary>
        /// This class reads web properties from the attributes of a SOAP web element. It has no try
        /// block, so parse errors propagate to the caller.
        /// </summary>
        private sealed class SoapResponseHandler : WebPropertiesBase, IPropertiesLoader<XmlElement>
        {
            public SoapResponseHandler(ArchiveWebCache c, XmlElement docElement) : base(c)
            {
                LoadProperties(docElement);
            }

            /// <summary>
            /// Loads the behavior specific properties.
            /// </summary>
            /// <param name="docElement">The web element.</param>
            public void LoadProperties(XmlElement docElement)
            {
                // A missing Id attribute gives Guid.Empty. A present but malformed one throws
                // FormatException.
                if (docElement.HasAttribute("Id"))
                {
                    WebId = new Guid(docElement.Attributes["Id"].Value);
                }
                else
                {
                    WebId = Guid.Empty;
                }
                // Missing Title or Url attributes become empty strings.
                WebTitle = docElement.GetAttributeValueOrEmpty("Title");
                WebUrl = docElement.GetAttributeValueOrEmpty("Url");
                ServerRelativePath = Uri.TryCreate(WebUrl, UriKind.Absolute, out var webUri) ? webUri.AbsolutePath : WebUrl;
            }
        }
    }
}
