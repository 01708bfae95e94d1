/*
 * Describes one source of a restore as plain XML-serialized properties: where it lives (site, web
 * and list IDs, URL and paths), what it is, and when it was captured. Each property maps to a
 * child element with the same name.
 */
using System;

namespace Core.Restore.Models
{
    using System.Xml.Serialization;
    using Pelvera.SharePoint.Core;

    public class RestoreSource
    {
        /// <summary>
        /// A string, unlike the Guid-typed WebID and ListID.
        /// </summary>
        [XmlElement]
        public string SiteID
        {
            get;
            set;
        }

        [XmlElement]
        public Guid WebID
        {
            get;
            set;
        }

        [XmlElement]
        public Guid ListID
        {
            get;
            set;
        }

        [XmlElement]
        public string Url
        {
            get;
            set;
        }

        [XmlElement]
        public string ItemName
        {
            get;
            set;
        }

        /// <summary>
        /// XmlSerializer writes the enum by member name, so renaming a member stops saved files
        /// from reading back.
        /// </summary>
        [XmlElement]
        public RestoreSourceType Type
        {
            get;
            set;
        }

        [XmlElement]
        public string RelativePath
        {
            get;
            set;
        }

        [XmlElement]
        public string AbsolutePath
        {
            get;
            set;
        }

        [XmlElement]
        public string ListConfigFolderPath
        {
            get;
            set;
        }

        [XmlElement]
        public string WebConfigFolderPath
        {
            get;
            set;
        }

        [XmlElement]
        public string Title
        {
            get;
            set;
        }

        [XmlElement]
        public string Description
        {
            get;
            set;
        }

        [XmlElement]
        public DateTime LastModifiedOn
        {
            get;
            set;
        }

        [XmlElement]
        public string RepoName
        {
            get;
            set;
        }

        /// <summary>
        /// Written as an XML dateTime value, like LastModifiedOn.
        /// </summary>
        [XmlElement]
        public DateTime SnapTime
        {
            get;
            set;
        }
    }
}
