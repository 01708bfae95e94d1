/*
 * Holds the principal entries of an archived web, read from XML files in that web's element
 * folder. The constructor picks one of two loaders by the web's ServerProtocolName. "Rest" selects
 * a loader that reads files whose names contain SiteUserInfoList_ and takes every m:properties
 * element. Any other value selects a loader that reads files containing Users and takes the
 * children of their Users element. Both fill one ConcurrentDictionary keyed by principal ID,
 * exposed as ResolvedPrincipals. Each read of SiteUserInfoCache runs the loader's scan again, and
 * errors are logged per document or per principal instead of thrown.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Core.FileSystem;
using Diagnostics2;
using Pelvera.SharePoint.Core;
namespace Core.Archive
{
    /// <summary>
    /// Container for caching items principal information during the Archive within the archival process
    /// </summary>
    public class ArchiveSiteUserInformationCache
    {
        /// <summary>
        /// resolved principals collection dictionary 
        /// </summary>
        internal ConcurrentDictionary<int, SPPrincipalCache> ResolvedPrincipals => InformationCacheContext.PrincipalCache;

        /// <summary>
        /// Site Information Principal
        /// </summary>
        internal Task<ArchiveSiteUserInformationCache> SiteUserInfoCache => InformationCacheContext.GetSiteUserInfo();

        /// <summary>
        /// File system traversor
        /// </summary>
        internal FileSystemTraversor traversor;


        /// <summary>
        /// Kept so the loader's base constructor can copy the web cache; in this class the metadata
        /// settings are only used to choose the loader.
        /// </summary>
        private ArchiveWebCache archiveWeb;
        private Models.WebMetadataSettings webMetadataSettings;
    
        
        /// <summary>
        /// Loader chosen once in the constructor, and the owner of the principal dictionary.
        /// </summary>
        private readonly PrincipalLoaderBase InformationCacheContext;

        /// <summary>
        /// Initiates an instance of <see cref="ArchiveSiteUserInformationCache"/>
        /// </summary>
        /// <param name="archiveWeb">Archive Web Cache</param>
        /// <param name="webMetadataSettings">Current web metadata settings</param>
   
        public ArchiveSiteUserInformationCache(ArchiveWebCache archiveWeb, Models.WebMetadataSettings webMetadataSettings)
        {
            
                this.archiveWeb = archiveWeb;
                this.webMetadataSettings = webMetadataSettings;
          
            // Must be assigned before the loader is built, because PrincipalLoaderBase copies
            // parentCache.traversor in its constructor; reordering would leave the loader with a
            // null traversor.
            this.traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            // Case-sensitive exact match: "rest", null or any other value falls through to the
            // Users-file loader.
            if (this.webMetadataSettings.ServerProtocolName == "Rest")
            {
                this.InformationCacheContext = new SiteUserInfoListPrincipalLoader(this);
            }
            else
            {
                this.InformationCacheContext = new CSOMSiteUserInformationCacheContext(this);
            }
        }

        #region ExecutionContext

        /// <summary>
        /// Siteuserinfo container context
        /// </summary>
        private abstract class PrincipalLoaderBase
        {
            /// <summary>
            /// Archive Web Cache
            /// </summary>
            protected internal ArchiveWebCache WebCache;
            /// <summary>
            /// resolved principals collection dictionary 
            /// </summary>
            protected internal ConcurrentDictionary<int, SPPrincipalCache> PrincipalCache;
            protected internal FileSystemTraversor Traversor;


            /// <summary>
            /// parent site user information container
            /// </summary>
            protected internal ArchiveSiteUserInformationCache OwnerCache;
            /// <summary>
            /// Load principals from xml structure
            /// </summary>
            /// <param name="doc">Xml document that is loaded</param>
            protected internal abstract void LoadPrincipals(XPathDocument doc);

            /// <summary>
            /// Method to collect principals associated with the archived web
            /// </summary>
            protected internal abstract Task<ArchiveSiteUserInformationCache> GetSiteUserInfo();

            /// <summary>
            /// Basic constructor of all principal containers
            /// </summary>
            /// <param name="parentCache">parent information cache</param>
            protected PrincipalLoaderBase(ArchiveSiteUserInformationCache parentCache)
            {
                // Each loader gets its own empty dictionary, so principals exist only after
                // GetSiteUserInfo has run.
                this.WebCache = parentCache.archiveWeb;
                this.Traversor = parentCache.traversor;
                this.PrincipalCache = new ConcurrentDictionary<int, SPPrincipalCache>();
                this.OwnerCache = parentCache;
            }

            /// <summary>
            /// Loads an xml file without resolving external entities
            /// </summary>
            /// <param name="path">Path of the xml file</param>
            protected static XPathDocument LoadDocument(string path)
            {
                // DTDs are ignored and no resolver is set, so no external entity or reference is
                // fetched while parsing.
                XmlReaderSettings readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
                // XPathDocument reads the whole file into memory, so the reader can be disposed as
                // soon as it is built.
                using (XmlReader reader = XmlReader.Create(path, readerSettings))
                {
                    return new XPathDocument(reader);
                }
            }
        }

        /// <summary>
        /// Container for storing archival principals 
        /// </summary>
        private sealed class SiteUserInfoListPrincipalLoader : PrincipalLoaderBase
        {
            internal SiteUserInfoListPrincipalLoader(ArchiveSiteUserInformationCache parentCache) : base(parentCache)
            {

            }

            protected internal override async Task<ArchiveSiteUserInformationCache> GetSiteUserInfo()
            {
                // Every file in the element folder is checked by a case-sensitive substring match,
                // and all matching files merge into the same dictionary.
                foreach (FileSystemInfoCache file in Traversor.EnumerateFiles(WebCache.ElementFolderPath, "*.*"))
                {
                    if (file.Name.Contains("SiteUserInfoList_"))
                    {
                        XPathDocument principalsDocument = LoadDocument(file.FullName);
                        this.LoadPrincipals(principalsDocument);
                    }
                }
                // Returns the owning cache, so awaiting SiteUserInfoCache gives the caller the
                // cache whose dictionary was just filled.
                return this.OwnerCache;
            }
            protected internal override void LoadPrincipals(XPathDocument document)
            {
                try
                {

                    // The m prefix resolves through SPClaimsContext.DefaultNamespaces, and
                    // m:properties elements at any depth each become one principal.
                    var enumerator = document.CreateNavigator().Select("//m:properties", Pelvera.SharePoint.Core.SPClaimsContext.DefaultNamespaces);
                    foreach (XPathNavigator navigator in enumerator)
                    {
                        AddPrincipal(navigator);
                    }
                  
                }
                catch (Exception e)
                {
                    // A failure here stops only this document; principals already added from it
                    // remain.
                    ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveSiteUserInformationCache", "LoadPrincipals", e.Message);

                }
            }

            private void AddPrincipal(XPathNavigator navigator)
            {
                try
                {
                    SPPrincipalCache principal = new SPPrincipalCache(navigator);
                    // TryAdd keeps the first entry for an ID. If ID 7 appears in two files, the
                    // copy from the file enumerated first stays and the later one is dropped
                    // without a log.
                    PrincipalCache.TryAdd(principal.ID, principal);

                }
                catch (Exception e)
                {
                    // Only this principal is skipped; the loop in LoadPrincipals goes on to the
                    // next node.
                    ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveSiteUserInformationCache", "AddPrincipal", e.Message);

                }
            }
        }
        /// <summary>
        /// Hosts for collecting the user information. 
        /// </summary>
        private sealed class CSOMSiteUserInformationCacheContext : PrincipalLoaderBase
        {
            internal CSOMSiteUserInformationCacheContext(ArchiveSiteUserInformationCache parentCache) : base(parentCache)
            {

            }

            protected internal override async Task<ArchiveSiteUserInformationCache> GetSiteUserInfo()
            {
                foreach (FileSystemInfoCache file in Traversor.EnumerateFiles(WebCache.ElementFolderPath, "*.*"))
                {
                    // Case-sensitive substring match, so any file name containing Users is loaded.
                    if (file.Name.Contains("Users"))
                    {
                        XPathDocument principalsDocument = LoadDocument(file.FullName);
                        this.LoadPrincipals(principalsDocument);
                    }
                }
                return this.OwnerCache;

            }


            protected internal override void LoadPrincipals(XPathDocument document)
            {
                try
                {
                    XPathNavigator navigator = document.CreateNavigator();
                    XmlDocument xDoc = new XmlDocument();
                    // Re-parsing the OuterXml gives an XmlDocument for the element indexer. If the
                    // root has no Users child, the indexer returns null, and the resulting
                    // exception is caught below.
                    xDoc.LoadXml(navigator.OuterXml);
                    XmlNodeList list = xDoc.DocumentElement["Users"].ChildNodes;
                    // Each child is cast to XmlElement, so a non-element child such as a comment
                    // raises an exception that ends this file's loop at the catch.
                    foreach (XmlElement element in list)
                    {
                        AddPrincipal(element);
                    }
                }
                catch (Exception e)
                {
                    ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveSiteUserInformationCache", "LoadPrincipals", e.Message);

                }
            }

            private void AddPrincipal(XmlElement element)
            {
                try
                {
                    SPPrincipalCache principal = new SPPrincipalCache(element);
                    // As in the other loader, a repeated ID keeps the first principal added.
                    PrincipalCache.TryAdd(principal.ID, principal);

                }
                catch (Exception e)
                {
                    // Only this element is skipped, and later Users children are still processed.
                    ErrorLogger.CreateLogger().WriteError(Guid.Empty, "ArchiveSiteUserInformationCache", "AddPrincipal", e.Message);

                }
            }
    }
        #endregion
}
}
