/*
 * Builds an in-memory view of one archived list from its ".config" folder. CreateCache opens
 * List.xml and List.xml.metadata, and the metadata's ServerProtocolName picks one of two backends:
 * a REST backend that reads the d: child nodes of an m:properties element, or a SOAP backend that
 * reads attributes of the list element. The chosen backend fills its scalar fields once, through
 * LoadProperties, during construction, and the outer class's properties read those fields. Fields,
 * content types, the server-relative URL, the list template and the content-types flag are loaded
 * separately from files in the element folder, through lazy tasks that start on first read of the
 * matching property. Failures are logged through ErrorLogger rather than thrown: CreateCache then
 * returns null, and the lazy loaders return empty, partial or default results, except the SOAP
 * content-type loader, which returns null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using System.Xml.XPath;
using Core.Archive.Models;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using SharePoint.Helpers;
using Pelvera.SharePoint.Core.Extensions;

namespace Core.Archive
{
    /// <summary>
    /// This class contains list metadata and has objects to list fields and content types
    /// </summary>
    public class ArchiveListCache : ArchiveElementBase
    {
        /// <summary>
        /// Backend that holds the list's scalar properties and lazy loaders. Only the two data
        /// constructors assign it, and every loader-backed property below reads through it.
        /// </summary>
        private readonly ListCacheBackend _archiveListLoader;
        /// <summary>
        /// Parent web cache. The SOAP backend reads its ServerRelativeUrl while loading properties,
        /// so it has to be assigned before LoadProperties runs.
        /// </summary>
        private readonly ArchiveWebCache _parentWeb;
        /// <summary>
        /// Settings read from List.xml.metadata. Their ServerProtocolName decided which backend was
        /// built; ListMetadata exposes them.
        /// </summary>
        private Core.Archive.Models.ListMetadataSettings _ListMetadata;
        /// <summary>
        /// Common setup chained by both data constructors. Because it runs first, _parentWeb is
        /// already set when a backend's LoadProperties reads it through ownerCache.
        /// </summary>
        private ArchiveListCache(string elementFolderPath, ArchiveWebCache parentWeb)
            : base(elementFolderPath, ArchiveElementType.List)

        {
            _parentWeb = parentWeb;
        }

        /// <summary>
        /// REST variant: receives the m:properties node selected from List.xml and hands it to a
        /// NavigatorListBackend.
        /// </summary>
        private ArchiveListCache(string itemsFolderPath, ArchiveWebCache parentWeb, XPathNavigator propertiesNavigator, ListMetadataSettings listMetadataSettings)
            : this(itemsFolderPath, parentWeb)
        {
            _ListMetadata = listMetadataSettings;
            _archiveListLoader = new NavigatorListBackend(this);
            (_archiveListLoader as IPropertyLoader<XPathNavigator>).LoadProperties(propertiesNavigator);
        }

        /// <summary>
        /// SOAP variant: receives the document element of List.xml, whose attributes carry the list
        /// properties.
        /// </summary>
        private ArchiveListCache(string itemsFolderPath, ArchiveWebCache parentWeb, XmlElement propertiesElement, ListMetadataSettings listMetadataSettings)
            : this(itemsFolderPath, parentWeb)
        {
            _ListMetadata = listMetadataSettings;
            // The backend must be assigned before LoadProperties runs. The SOAP item-count warning
            // reads ownerCache.ParentWebUrl, which goes back through this field.
            _archiveListLoader = new ArchiveListCacheSoapHandler(this);
            (_archiveListLoader as IPropertyLoader<XmlElement>).LoadProperties(propertiesElement);
        }

        public ArchiveWebCache ParentWeb
        {
            get
            {
                return _parentWeb;
            }
        }
        /// <summary>
        /// Returns null, not an exception, in four cases: the entry is not a directory whose name
        /// ends in ".config"; List.xml is missing; the metadata is null or names a protocol other
        /// than "Rest" or "Soap"; or any step throws. In the last case the folder path and message
        /// are logged. The suffix check is case-sensitive, so a folder ending in ".CONFIG" is
        /// skipped.
        /// </summary>
        public async static Task<ArchiveListCache> CreateCache(FileSystemInfoCache listConfigFolder, ArchiveWebCache parentWeb)
        {
            try
            {
                if (listConfigFolder.IsDirectory && listConfigFolder.Name.EndsWith(".config"))
                {
                    FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                    // The metadata file sits beside List.xml in the same folder and is only loaded
                    // once List.xml is known to exist.
                    var metadataFilePath = Path.Combine(listConfigFolder.FullName, "List.xml.metadata");
                    // Parse the list file
                    var propertiesFilePath = Path.Combine(listConfigFolder.FullName, "List.xml");
                    var propertyFileInfo = fileSystemTraversor.CreateFileCache(propertiesFilePath);
                    if (propertyFileInfo.Exists)
                    {
                        // The stream stays open across the metadata await, and whichever parser
                        // branch runs reads from this one stream.
                        using (FileStream propertiesStream = propertyFileInfo.OpenRead())
                        {
                            var listMetadata = await ListMetadataSettings.LoadProjectAsync(metadataFilePath);

                            // The protocol names are compared exactly, so "rest" or "SOAP" fall
                            // through to the null return just like a missing metadata file.
                            if (listMetadata?.ServerProtocolName == "Rest")
                            {
                                var document = new XPathDocument(propertiesStream);
                                // Takes the first m:properties element anywhere in List.xml,
                                // resolved with the shared namespace table. The REST backend then
                                // reads its d: children.
                                var propertiesNavigator = document.CreateNavigator().SelectSingleNode("//m:properties", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces);
                                return new ArchiveListCache(listConfigFolder.FullName, parentWeb, propertiesNavigator, listMetadata);
                            }
                            else if (listMetadata?.ServerProtocolName == "Soap")
                            {
                                var document = new XmlDocument();
                                document.Load(propertiesStream);
                                // Only the root element is passed on, because the SOAP backend
                                // reads list properties from its attributes.
                                var propertiesElement = document.DocumentElement;
                                return new ArchiveListCache(listConfigFolder.FullName, parentWeb, propertiesElement, listMetadata);
                            }
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                // Failures in parsing, in metadata loading or inside a backend's LoadProperties
                // all land here. That includes missing or malformed required values, so such a
                // list yields null.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "CreateCacheAsync", new string[] { listConfigFolder.FullName, exp.Message });
            }

            return null;
        }


        /// <summary>
        /// List Fields
        /// </summary>
        public Task<List<ArchiveFieldCache>> Fields
        {
            get
            {
                // Returns the lazy task. The first read starts the chosen backend's
                // GetListFieldsAsync, and later reads go through the same lazy Value.
                return _archiveListLoader.FieldsLazy.Value;
            }
        }

        /// <summary>
        /// List server relative Url
        /// </summary>
        public Task<string> ServerRelativeUrl
        {
            get
            {
                // For REST this comes from ServerRelativeUrl.xml. For SOAP it is the RootFolder
                // attribute captured in LoadProperties, and List.xml is read again only when that
                // attribute was blank.
                return _archiveListLoader.ServerRelativeUrlLazy.Value;
            }
        }

        /// <summary>
        /// 	List Template Element
        /// </summary>
        public Task<SPListTemplateElements> SPListTemplate
        {
            get
            {
                // REST builds this from the loaded BaseTemplate alone. SOAP parses
                // ListTemplate.xml and also fills ContentTypeEnabled.
                return _archiveListLoader.SPListTemplateLazy.Value;
            }
        }

        /// <summary>
        /// List Content Types
        /// </summary>
        public Task<List<ArchiveContentTypeCache>> ContentTypes
        {
            get
            {
                // Both backends read ContentTypes.xml. When a failure happens outside the per-item
                // handling, SOAP yields null, while REST yields whatever it had collected so far.
                return _archiveListLoader.ContentTypesLazy.Value;
            }
        }

        /// <summary>
        /// ContentTypesEnabled flag
        /// </summary>
        public Task<bool> ContentTypesEnabled
        {
            get
            {
                // REST answers from the ContentTypesEnabled node captured at load time. SOAP
                // awaits SPListTemplate, so reading this flag also triggers the ListTemplate.xml
                // read.
                return _archiveListLoader.ContentTypesEnabledLazy.Value;
            }
        }

        /// <summary>
        /// List ID
        /// </summary>
        public Guid ID
        {
            get
            {
                // Filled once in LoadProperties. REST parses d:Id with the Guid constructor; SOAP
                // uses Guid.Empty when the ID attribute does not parse.
                return _archiveListLoader.ListId;
            }
        }

        /// <summary>
        /// EnableVersioning flag
        /// </summary>
        public bool EnableVersioning
        {
            get
            {
                // SOAP leaves this false when the EnableVersioning attribute does not parse; REST
                // requires the d:EnableVersioning node.
                return _archiveListLoader.EnableVersioning;
            }
        }

        /// <summary>
        /// List BaseType
        /// </summary>
        public Pelvera.SharePoint.Core.SPBaseType BaseType
        {
            get
            {
                // SOAP parses the BaseType attribute as an enum name or number and keeps the
                // enum's default value when that fails. REST casts the d:BaseType integer.
                return _archiveListLoader.BaseType;
            }
        }

        /// <summary>
        /// List EnableMinorVersions flag
        /// </summary>
        public bool EnableMinorVersions
        {
            get
            {
                // Backed by the backend. This is separate from the EnableMinorVersion
                // auto-property further down, which has its own internal setter.
                return _archiveListLoader.EnableMinorVersions;
            }
        }

        /// <summary>
        /// Parent web Url
        /// </summary>
        public string ParentWebUrl
        {
            get
            {
                // SOAP takes this from the WebFullUrl attribute; REST takes it from
                // d:ParentWebUrl.
                return _archiveListLoader.ParentWebUrl;
            }
        }

        /// <summary>
        /// List ItemCount 
        /// </summary>
        public int ItemCount
        {
            get
            {
                // SOAP stores 0 and logs a warning when the ItemCount attribute is not an integer.
                return _archiveListLoader.ItemCount;
            }
        }

        /// <summary>
        /// List LastItemModifiedDate 
        /// </summary>
        public DateTime LastItemModifiedDate
        {
            get
            {
                // For SOAP this is the list's Modified attribute. When that cannot be parsed, the
                // current UTC time is used instead, so an unparsable date reads as just modified.
                return _archiveListLoader.LastItemModifiedDate;
            }
        }

        /// <summary>
        /// List Title 
        /// </summary>
        public string Title
        {
            get
            {
                return _archiveListLoader.Title;
            }
        }

        /// <summary>
        /// List Description
        /// </summary>
        public string Description
        {
            get
            {
                // REST reads d:Description without requiring the node. SOAP never assigns a
                // description, so on that path this stays null.
                return _archiveListLoader.Description;
            }
        }

        /// <summary>
        /// List Hidden
        /// </summary>
        public bool Hidden
        {
            get
            {
                return _archiveListLoader.Hidden;
            }
        }

        /// <summary>
        /// Enable Moderator flag
        /// </summary>
        public bool EnableModeration
        {
            get
            {
                return _archiveListLoader.EnableModeration;
            }
        }

        /// <summary>
        /// List image Url
        /// </summary>
        public string ImageUrl
        {
            get
            {
                return _archiveListLoader.ImageUrl;
            }
        }

        /// <summary>
        /// A value of EntityType name 
        /// </summary>
        public string EntityTypeName
        {
            get
            {
                // REST reads d:EntityTypeName directly. SOAP derives the name from RootFolder and
                // leaves it null when RootFolder is not longer than the parent web URL.
                return _archiveListLoader.EntityTypeName;
            }
        }

        /// <summary>
        /// ForceCheckout flag
        /// </summary>
        public bool ForceCheckout
        {
            get
            {
                // Only the REST backend assigns this; on the SOAP path it stays false.
                return _archiveListLoader.ForceCheckout;
            }
        }

        /// <summary>
        /// EnableAttachments flag
        /// </summary>
        public bool EnableAttachments
        {
            get
            {
                return _archiveListLoader.EnableAttachments;
            }
        }

        /// <summary>
        /// Document Template Url
        /// </summary>
        public string DocTemplateUrl { get; internal set; }

        /// <summary>
        /// EnableFolderCreation flag
        /// </summary>
        public bool EnableFolderCreation { get; internal set; }

        /// <summary>
        /// MajorVersionLimit: number of major versions
        /// </summary>
        public int MajorVersionLimit { get; internal set; }

        /// <summary>
        /// EnableMinorVersions flag
        /// </summary>
        public bool EnableMinorVersion { get; internal set; }

        /// <summary>
        /// MajorWithMinorVersionsLimit: number of minor versions for which to maintain major versions
        /// </summary>
        public int MajorWithMinorVersionsLimit { get; internal set; }

        /// <summary>
        /// ExcludeFromOfflineClient flag
        /// </summary>
        public bool ExcludeFromOfflineClient { get; internal set; }

        /// <summary>
        /// list last modified
        /// </summary>
        public DateTime LastModified { get; internal set; }

        /// <summary>
        /// IsRatingEnabled flag
        /// </summary>
        public bool IsRatingEnabled { get; internal set; }

        /// <summary>
        /// Voting experience type rating/likes
        /// </summary>
        public VotingExperience VotingExperienceType { get; internal set; }
        /// <summary>
        /// Returns the settings passed to the constructor, which are the same object whose
        /// ServerProtocolName chose the backend.
        /// </summary>
        public Core.Archive.Models.ListMetadataSettings ListMetadata { get { return _ListMetadata; } }
        /// <summary>
        /// Loader object that loads the List Properties
        /// </summary>
        private abstract class ListCacheBackend
        {
            /// <summary>
            /// The lazies wrap abstract methods, so nothing is read here. Each loader first runs
            /// when its property is read, after LoadProperties has filled fields it may depend on,
            /// such as BaseTemplate and ContentTypesEnabled.
            /// </summary>
            public ListCacheBackend(ArchiveListCache c)
            {
                ownerCache = c;

                // In Lazy<T>, LazyThreadSafetyMode.PublicationOnly lets threads racing on first
                // access each run the factory and keeps the first result. Loaders should therefore
                // tolerate running concurrently.
                SPListTemplateLazy =
                    new AsyncLazy<SPListTemplateElements>(() => { return GetListTemplateAsync(); },
                        LazyThreadSafetyMode.PublicationOnly);


                ServerRelativeUrlLazy =
                    new AsyncLazy<string>(() => { return GetServerRelativeUrlAsync(); },
                        LazyThreadSafetyMode.PublicationOnly);

                FieldsLazy =
                   new AsyncLazy<List<ArchiveFieldCache>>(() => { return GetListFieldsAsync(); },
                       LazyThreadSafetyMode.PublicationOnly);

                ContentTypesLazy =
                    new AsyncLazy<List<ArchiveContentTypeCache>>(() => { return GetContentTypesAsync(); },
                       LazyThreadSafetyMode.PublicationOnly);

                ContentTypesEnabledLazy =
                    new AsyncLazy<bool>(() => { return IsContentTypeEnabled(); },
                       LazyThreadSafetyMode.PublicationOnly);
            }

            /// <summary>
            /// Scalar list properties. In the shown code they are written only by a subclass's
            /// LoadProperties and read by the outer class's properties.
            /// </summary>
            protected internal bool EnableVersioning;
            protected internal Pelvera.SharePoint.Core.SPBaseType BaseType;
            protected internal bool EnableMinorVersions;
            protected internal string ParentWebUrl;
            protected internal int ItemCount;
            protected internal DateTime LastItemModifiedDate;
            protected internal string Title;
            protected internal string Description;
            protected internal bool Hidden;
            protected internal bool EnableModeration;
            protected internal string EntityTypeName;
            protected internal bool ContentTypesEnabled;
            protected internal bool ForceCheckout;
            protected internal bool EnableAttachments;
            protected internal string ImageUrl;
            protected internal Guid ListId;
            protected internal string _fieldsSchemaXml;
            /// <summary>
            /// The SOAP backend keeps the whole list element's outer XML here.
            /// </summary>
            protected internal string SourceXml;
            /// <summary>
            /// REST fills this from d:BaseTemplate and returns it from GetListTemplateAsync. SOAP
            /// takes its template from ListTemplate.xml instead.
            /// </summary>
            protected internal Pelvera.SharePoint.Core.SPListTemplateType BaseTemplate;
            protected internal ListMetadataSettings ListMetadata;

            protected internal readonly AsyncLazy<bool> ContentTypesEnabledLazy;
            protected internal readonly AsyncLazy<SPListTemplateElements> SPListTemplateLazy;
            protected internal readonly AsyncLazy<string> ServerRelativeUrlLazy;
            protected internal AsyncLazy<List<ArchiveFieldCache>> FieldsLazy;
            protected internal AsyncLazy<List<ArchiveContentTypeCache>> ContentTypesLazy;

            /// <summary>
            /// The ArchiveListCache that owns this backend. Loaders use its ElementFolderPath to
            /// find their files, and the SOAP loader also reads its parent web.
            /// </summary>
            protected readonly ArchiveListCache ownerCache;

            /// <summary>
            /// These are the factories behind the lazies; each backend decides which file, if any,
            /// it reads.
            /// </summary>
            protected abstract Task<SPListTemplateElements> GetListTemplateAsync();

            protected abstract Task<bool> IsContentTypeEnabled();

            protected abstract Task<string> GetServerRelativeUrlAsync();

            protected abstract Task<List<ArchiveFieldCache>> GetListFieldsAsync();

            protected abstract Task<List<ArchiveContentTypeCache>> GetContentTypesAsync();
        }

        /// <summary>
        /// Kind of voting a list uses, exposed through VotingExperienceType.
        /// </summary>
        public enum VotingExperience
        {
            None,
            Ratings,
            Likes
        }

        /// <summary>
        /// REST backend. List properties come from the d: child elements of the m:properties node,
        /// and the lazy data from files in the element folder that use the same m:properties shape.
        /// </summary>
        private sealed class NavigatorListBackend : ListCacheBackend, IPropertyLoader<XPathNavigator>
        {
            public NavigatorListBackend(ArchiveListCache cache)
                : base(cache)
            {
            }

            /// <summary> 
            /// Loads the properties of the list
            /// </summary>
            /// <param name="propertiesNavigator">
            /// The properties element of the list from the REST api
            /// </param>        
            public void LoadProperties(XPathNavigator propertiesNavigator)
            {
                // Most values pass through XPathExtensions.EnsureAvailability, named for the
                // property, before conversion. A ValueAs* conversion that fails throws, and the
                // exception reaches CreateCache, which logs it and returns null.
                EnableVersioning = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:EnableVersioning", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "EnableVersioning").ValueAsBoolean;
                // BaseTemplate and BaseType are integer codes cast straight to the enums. An
                // unknown number therefore becomes an unnamed enum value rather than an error.
                BaseTemplate = (Pelvera.SharePoint.Core.SPListTemplateType)(XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:BaseTemplate", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "BaseTemplate").ValueAsInt);
                BaseType = (Pelvera.SharePoint.Core.SPBaseType)(XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:BaseType", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "BaseType").ValueAsInt);
                EnableMinorVersions = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:EnableMinorVersions", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "EnableMinorVersions").ValueAsBoolean;
                ParentWebUrl = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:ParentWebUrl", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "ParentWebUrl").Value;
                ItemCount = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:ItemCount", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "ItemCount").ValueAsInt;
                LastItemModifiedDate = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:LastItemModifiedDate", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "LastItemModifiedDate").ValueAsDateTime;
                // The Guid constructor throws FormatException on a malformed d:Id, which aborts
                // construction of the whole cache.
                ListId = new Guid(XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:Id", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "Id").Value);
                Title = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:Title", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "Title").Value;
                // Description is the one text property read without requiring its node.
                Description = XPathExtensions.GetNodeValueOrEmpty(propertiesNavigator.SelectSingleNode("d:Description", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces));
                EntityTypeName = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:EntityTypeName", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "EntityTypeName").Value;
                Hidden = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:Hidden", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "Hidden").ValueAsBoolean;
                EnableModeration = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:EnableModeration", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "EnableModeration").ValueAsBoolean;
                // These three flags are read straight from SelectSingleNode with no availability
                // check, so their nodes must be present in the properties.
                ContentTypesEnabled = propertiesNavigator.SelectSingleNode("d:ContentTypesEnabled", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces).ValueAsBoolean;
                ForceCheckout = propertiesNavigator.SelectSingleNode("d:ForceCheckout", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces).ValueAsBoolean;
                EnableAttachments = propertiesNavigator.SelectSingleNode("d:EnableAttachments", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces).ValueAsBoolean;
                ImageUrl = XPathExtensions.EnsureAvailability(propertiesNavigator.SelectSingleNode("d:ImageUrl", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces), "ImageUrl").Value;
            }

            /// <summary>
            /// Reads ServerRelativeUrl.xml from the element folder on a pool thread. A missing
            /// file, a missing node or any error all give an empty string; errors are also logged.
            /// </summary>
            protected override Task<string> GetServerRelativeUrlAsync()
            {
                //Load from RestApi Cache
                return Task.Run(() =>
                {
                    try
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "ServerRelativeUrl.xml");
                        var serverRelativeUrlCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (serverRelativeUrlCache.Exists)
                        {
                            using (FileStream relativeUrlStream = serverRelativeUrlCache.OpenRead())
                            {
                                var document = new XPathDocument(relativeUrlStream);
                                // The ?. and ?? operators turn a missing d:ServerRelativeUrl node
                                // into an empty string instead of null.
                                return document.CreateNavigator().SelectSingleNode("//m:properties/d:ServerRelativeUrl", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces)?.Value ?? string.Empty;
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "GetServerRelativeUrlAsync", new string[] { exp.Message });

                    }
                    return string.Empty;
                });
            }

            /// <summary>
            /// Builds one ArchiveFieldCache per m:properties element found anywhere in Fields.xml.
            /// </summary>
            protected override Task<List<ArchiveFieldCache>> GetListFieldsAsync()
            {
                return Task.Run(() =>
                {
                    // The list is created outside the try, so an error partway through still
                    // returns the fields built so far. A missing file returns an empty list.
                    var listFields = new List<ArchiveFieldCache>();

                    try
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "Fields.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            using (FileStream fieldsStream = fileCache.OpenRead())
                            {
                                var document = new XPathDocument(fieldsStream);

                                var navigator = document.CreateNavigator();
                                var fieldsPropertiesNavigators = navigator.Select("//m:properties", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces);

                                while (fieldsPropertiesNavigators.MoveNext())
                                {
                                    // A field that fails to build is logged and skipped, so one
                                    // bad entry does not drop the rest.
                                    try
                                    {
                                        var field = new ArchiveFieldCache(ownerCache, fieldsPropertiesNavigators.Current);
                                        listFields.Add(field);
                                        ErrorLogger.Try(() =>
                                        {
                                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ArchiveListCache", "RetrieveListFieldsAsync",
                                                new string[] { field.DisplayName, field.InternalName });
                                        });
                                    }
                                    catch (Exception exp)
                                    {
                                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "CacheFields", new string[] { exp.Message });
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveElements", "RetreiveListFieldsAsync", new string[] { exp.Message });
                    }

                    return listFields;
                });
            }

            protected override Task<SPListTemplateElements> GetListTemplateAsync()
            {
                // The REST backend takes BaseTemplate from the list properties and leaves
                // ContentTypeEnabled false. The REST flag comes from ContentTypesEnabled instead.
                return Task.FromResult(new SPListTemplateElements() { BaseTemplate = this.BaseTemplate });
            }

            /// <summary>
            /// Follows the same pattern as the fields loader over ContentTypes.xml. It builds one
            /// ArchiveContentTypeCache per m:properties node, logs and skips bad entries, and
            /// returns a partial or empty list on failure.
            /// </summary>
            protected override Task<List<ArchiveContentTypeCache>> GetContentTypesAsync()
            {
                return Task.Run(() =>
                {
                    var listContentTypes = new List<ArchiveContentTypeCache>();

                    try
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "ContentTypes.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            using (FileStream contentTypesStream = fileCache.OpenRead())
                            {
                                var document = new XPathDocument(contentTypesStream);

                                var navigator = document.CreateNavigator();
                                var fieldsPropertiesNavigators = navigator.Select("//m:properties", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces);

                                while (fieldsPropertiesNavigators.MoveNext())
                                {
                                    try
                                    {
                                        ArchiveContentTypeCache contentType = new ArchiveContentTypeCache(ownerCache, fieldsPropertiesNavigators.Current);
                                        listContentTypes.Add(contentType);

                                        ErrorLogger.Try(() =>
                                        {
                                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ArchiveListCache", "RetrieveContentTypesAsync",
                                                new string[] { contentType.Name, contentType.ID });
                                        });
                                    }
                                    catch (Exception exp)
                                    {
                                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "RetrieveContentTypesAsync", new string[] { exp.Message });
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "RetrieveContentTypesAsync", new string[] { exp.Message });
                    }

                    return listContentTypes;
                });
            }

            protected override Task<bool> IsContentTypeEnabled()
            {// See the ContentTypes enabled property loaded from List Properties
                // No file is read; the task completes at once with the value LoadProperties
                // captured.
                return Task.FromResult(ContentTypesEnabled);

            }
        }

        /// <summary>
        /// SOAP backend. List properties come from attributes of the List.xml root element, and the
        /// lazy data from files in the element folder written as elements and attributes.
        /// </summary>
        private sealed class ArchiveListCacheSoapHandler : ListCacheBackend, IPropertyLoader<XmlElement>
        {
            /// <summary>
            /// Holds RootFolder from the list element. It is the input for EntityTypeName and the
            /// ServerRelativeUrl result, and GetServerRelativeUrlAsync fills it from List.xml when
            /// it is blank.
            /// </summary>
            private string _serverRelativeUrl;

            public ArchiveListCacheSoapHandler(ArchiveListCache cache) : base(cache)
            {

            }
            /// <summary> 
            /// Loads the properties of the list
            /// </summary>
            /// <param name="document">
            /// The list element from the SOAP api
            /// </param>        
            public void LoadProperties(XmlElement document)
            {
                // The raw list XML is stored before any parsing, so SourceXml is kept even if a
                // later step throws.
                SourceXml = document.OuterXml;
                if (!Guid.TryParse(document.GetAttributeValueOrEmpty("ID"), out ListId))
                {
                    ListId = Guid.Empty;
                }
                Title = document.GetAttributeValueOrEmpty("Title");
                ParentWebUrl = document.GetAttributeValueOrEmpty("WebFullUrl");
                var modifiedDateText = document.GetAttributeValueOrEmpty("Modified");

                // An unparsable Modified value does not fail the load; the raw text is logged
                // together with the fallback.
                if (!DateTime.TryParse(modifiedDateText, out LastItemModifiedDate))
                {
                    LastItemModifiedDate = DateTime.UtcNow;
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "SPListCache", "LoadProperties", new string[] { "Unable to parse the datetime string", modifiedDateText });
                }
                _serverRelativeUrl = document.GetAttributeValueOrEmpty("RootFolder");
                // bool.TryParse leaves a flag false when the attribute is empty or is not
                // "True"/"False" in any casing.
                bool.TryParse(document.GetAttributeValueOrEmpty("EnableModeration"), out EnableModeration);
                bool.TryParse(document.GetAttributeValueOrEmpty("EnableAttachments"), out EnableAttachments);
                // Only a RootFolder longer than the parent web's URL yields an entity name;
                // otherwise EntityTypeName stays null. For example, a parent web at "/sites/a"
                // and a RootFolder of "/sites/a/Lists/Tasks" leave the segments "Lists" and
                // "Tasks".
                if (!string.IsNullOrWhiteSpace(_serverRelativeUrl) && _serverRelativeUrl.Length > ownerCache._parentWeb.ServerRelativeUrl.Length)
                {
                    // Only the length of the parent web URL is used: that many leading characters
                    // are dropped and the rest is split on '/'. Empty entries are removed, so
                    // leading or doubled slashes add no segments.
                    var urlSegments = _serverRelativeUrl.Substring(ownerCache._parentWeb.ServerRelativeUrl.Length).Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

                    var entityType = urlSegments.FirstOrDefault();
                    // A remainder made only of slashes leaves no segment, so the name becomes
                    // empty and the failure is logged.
                    if (string.IsNullOrWhiteSpace(entityType))
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "CMPackageCloudStorageClient", "GetOrCreateListCacheAsync", new string[] { "Unable to get entity type name from the URL", _serverRelativeUrl });
                        entityType = string.Empty;
                    }
                    else if (entityType.Equals("Lists", StringComparison.InvariantCultureIgnoreCase) || entityType.Equals("_catalogs", StringComparison.InvariantCultureIgnoreCase))
                    {
                        if (urlSegments.Length >= 2 && !string.IsNullOrWhiteSpace(urlSegments[1]))
                        {
                            entityType = string.Concat(urlSegments[1], entityType);
                        }
                        else
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, "CMPackageCloudStorageClient", "GetOrCreateListCacheAsync", new string[] { "Unable to get entity type name from the URL", _serverRelativeUrl });
                            entityType = string.Empty;
                        }
                    }
                    // The segment is URL-decoded and then made into a valid XML name. For example,
                    // "Shared%20Documents" becomes "Shared Documents" and then
                    // "Shared_x0020_Documents"; an empty name stays empty.
                    var decodedEntityType = HttpUtility.UrlDecode(entityType);
                    EntityTypeName = XmlConvert.EncodeName(decodedEntityType);
                }
                // ItemCount and the attributes read through Attributes[...] below are dereferenced
                // directly, so they must exist on the element. An ItemCount that does not parse
                // gives 0 with a warning.
                if (!int.TryParse(document.Attributes["ItemCount"].Value, out ItemCount))
                {
                    ItemCount = 0;
                    ErrorLogger.GetLogger().WriteWarning(Guid.Empty, "SPListCache.SoapHandler", "LoadProperties", new string[] { "Unable to parse item count from list document", ownerCache.ParentWebUrl, _serverRelativeUrl });
                }
                // Enum.TryParse accepts a member name or a number and leaves the enum's default
                // value on failure. The bool.TryParse calls that follow leave false on failure.
                Enum.TryParse<Pelvera.SharePoint.Core.SPBaseType>(document.Attributes["BaseType"].Value, out BaseType);
                bool.TryParse(document.Attributes["EnableVersioning"].Value, out EnableVersioning);
                //Major and minor versioning can be enabled at the same time, refer 'List.xml' file
                bool.TryParse(document.Attributes["EnableMinorVersion"].Value, out EnableMinorVersions);
                bool.TryParse(document.Attributes["Hidden"].Value, out Hidden);
                ImageUrl = document.GetAttributeValueOrEmpty("ImageUrl");
            }

            /// <summary>
            /// Reads the List element of ListTemplate.xml: EnabledContentTypes becomes
            /// ContentTypeEnabled, and ServerTemplate is parsed case-insensitively as an enum name
            /// or number. Because the flag is set before the enum parse, a bad ServerTemplate is
            /// logged but the flag is kept and BaseTemplate stays at its default. A missing file
            /// returns all defaults.
            /// </summary>
            protected override Task<SPListTemplateElements> GetListTemplateAsync()
            {
                return Task.Run(() =>
                {
                    SPListTemplateElements templateElements = new SPListTemplateElements();
                    try
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "ListTemplate.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            using (FileStream listTemplateStream = fileCache.OpenRead())
                            {
                                var document = new XPathDocument(listTemplateStream);
                                var navigator = document.CreateNavigator();
                                var contentTypesEnabled = false;
                                // When the file has no List element, listNode is null. The
                                // exception that follows is caught below, and whatever was set so
                                // far is returned.
                                var listNode = navigator.SelectSingleNode("//List");

                                string listTemplate = listNode.GetAttribute("ServerTemplate", string.Empty);
                                bool.TryParse(listNode.GetAttribute("EnabledContentTypes", string.Empty), out contentTypesEnabled);
                                templateElements.ContentTypeEnabled = contentTypesEnabled;
                                templateElements.BaseTemplate = (Pelvera.SharePoint.Core.SPListTemplateType)Enum.Parse(typeof(Pelvera.SharePoint.Core.SPListTemplateType), listTemplate, true);
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache-SoapHandler", "GetListTemplateAsync", new string[] { exp.Message });
                    }

                    return templateElements;
                });
            }

            /// <summary>
            /// Unlike the other loaders, this runs synchronously on the caller's thread. It reads
            /// the RootFolder attribute of List.xml only when RootFolder was blank at load time,
            /// and keeps what it finds in _serverRelativeUrl.
            /// </summary>
            protected override Task<string> GetServerRelativeUrlAsync()
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(_serverRelativeUrl))
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "List.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            using (FileStream listStream = fileCache.OpenRead())
                            {
                                var document = new XPathDocument(listStream);
                                var navigator = document.CreateNavigator();

                                var listNode = navigator.SelectSingleNode("//List");

                                _serverRelativeUrl = listNode.GetAttribute("RootFolder", string.Empty);
                            }
                        }
                    }
                }
                catch (Exception exp)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache-SoapHandler", "GetServerRelativeUrlAsync", new string[] { exp.Message });
                }

                // Whatever _serverRelativeUrl holds is returned, including when the read above
                // failed.
                return Task.FromResult(_serverRelativeUrl);
            }

            /// <summary>
            /// Fields come from the child nodes of the first Fields element under the document
            /// element of Fields.xml. A node that fails to build is logged and skipped. A missing
            /// Fields element makes the foreach throw, which is logged, and the list built so far
            /// is returned.
            /// </summary>
            protected override Task<List<ArchiveFieldCache>> GetListFieldsAsync()
            {
                return Task.Run(() =>
                {
                    var listFields = new List<ArchiveFieldCache>();

                    try
                    {
                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "Fields.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            // Open a file and insert items 
                            using (FileStream fieldsStream = fileCache.OpenRead())
                            {
                                var document = new XmlDocument();
                                document.Load(fileName);
                                foreach (XmlNode fieldProperties in document.DocumentElement["Fields"])
                                {

                                    try
                                    {
                                        var listField = new ArchiveFieldCache(ownerCache, fieldProperties);

                                        listFields.Add(listField);

                                        ErrorLogger.Try(() =>
                                        {
                                            ErrorLogger.GetLogger().WriteLine(Guid.Empty, "ArchiveListCache-Inner", "GetListFieldsAsync",
                                                new string[] { listField.DisplayName, listField.InternalName });
                                        });
                                    }
                                    catch (Exception exp)
                                    {
                                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache-Inner", "GetListFieldsAsync", new string[] { exp.Message });
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "GetListFieldsAsync", new string[] { exp.Message });
                    }

                    return listFields;
                });
            }

            /// <summary>
            /// Builds one ArchiveContentTypeCache per ContentType element at any depth in
            /// ContentTypes.xml. A failing element is logged and skipped. Any other failure inside
            /// the pool task propagates through the await and makes the method return null rather
            /// than an empty list, so readers of ContentTypes must allow for null.
            /// </summary>
            protected override async Task<List<ArchiveContentTypeCache>> GetContentTypesAsync()
            {
                try
                {
                    var listContentTypes = new List<ArchiveContentTypeCache>();
                    await Task.Run(() =>
                    {

                        FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var fileName = Path.Combine(ownerCache.ElementFolderPath, "ContentTypes.xml");
                        var fileCache = fileSystemTraversor.CreateFileCache(fileName);
                        if (fileCache.Exists)
                        {
                            using (FileStream contentTypesStream = fileCache.OpenRead())
                            {
                                var document = new XmlDocument();
                                document.Load(fileName);
                                foreach (XmlElement contentTypeElement in document.GetElementsByTagName("ContentType"))
                                {
                                    try
                                    {
                                        ArchiveContentTypeCache contentType = new ArchiveContentTypeCache(ownerCache, contentTypeElement);
                                        listContentTypes.Add(contentType);
                                    }
                                    catch (Exception exp)
                                    {
                                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache-Inner", "GetContentTypesAsync", new string[] { exp.Message });

                                    }
                                }
                            }
                        }
                    });
                    return listContentTypes;
                }
                catch (Exception exp)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveListCache", "GetContentTypesAsync", new string[] { exp.Message });
                }
                return null;
            }


            /// <summary>
            /// Shares the template lazy rather than reading ListTemplate.xml itself. A missing or
            /// failed template read therefore gives false.
            /// </summary>
            protected override async Task<bool> IsContentTypeEnabled()
            {
                // See the ContentTypes enabled property loaded from List Template Element
                return (await SPListTemplateLazy.Value).ContentTypeEnabled;
            }
        }

        /// <summary>
        /// Result of a list template load. The REST backend fills only BaseTemplate; the SOAP
        /// backend fills both members from ListTemplate.xml.
        /// </summary>
        public class SPListTemplateElements
        {
            public Pelvera.SharePoint.Core.SPListTemplateType BaseTemplate { get; set; }

            public bool ContentTypeEnabled { get; set; }
        }

        /// <summary>
        /// Lets each backend take its own kind of property source. The outer constructors cast the
        /// backend to the matching interface to call LoadProperties.
        /// </summary>
        private interface IPropertyLoader<T> where T : class
        {
            void LoadProperties(T document);
        }
    }
}
