using Core.Utilities;
using System;
using System.Xml.Serialization;

namespace Core.Archive.Models
{
    /// <summary>
    /// Holds the content source for archiving.
    /// </summary>
    public class ArchiveSource
    {
        /// <summary>
        /// Gets or sets the title.
        /// </summary>
        [XmlAttribute]
        public string Title { get; set; }

        /// <summary>
        /// Gets or sets the site id.
        /// </summary>
        [XmlElement]
        public string SiteId { get; set; }

        /// <summary>
        /// Gets or sets the content source url.
        /// </summary>
        [XmlAttribute]
        public string Url { get; set; }

        /// <summary>
        /// Gets or sets the weburl.
        /// </summary>
        [XmlAttribute]
        public string WebUrl { get; set; }


        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        [XmlElement]
        public string Description { get; set; }

        /// <summary>
        /// This is a public field rather than a property, but XmlSerializer still writes it as an
        /// element.
        /// </summary>
        [XmlElement]
        public ArchiveJobType TypeOfArchive;

        /// <summary>
        /// Gets or sets the content source type.
        /// </summary>
        [XmlAttribute]
        public string Type { get; set; }

        /// <summary>
        /// Gets or sets the id.
        /// </summary>
        [XmlAttribute]
        public string ID { get; set; }

        /// <summary>
        /// Gets or sets the LastmodifiedOn.
        /// </summary>
        [XmlElement]
        public DateTime LastModifiedOn { get; set; }

        /// <summary>
        /// Gets or sets the profile.
        /// </summary>
        [XmlElement]
        public Profile Profile { get; set; }      

        /// <summary>
        /// Gets or sets the stats.
        /// </summary>
        [XmlElement]
        public ArchiveSourceStats Stats { get; set; } = new ArchiveSourceStats();

        /// <summary>
        ///  Gets or sets the Team object.
        /// </summary> 
        [XmlElement]
        public Team Team { get; set; } = new Team();
    }

    /// <summary>
    /// Holds the team chosen as a content source. TeamArchive uses its ID to name the archive
    /// folders.
    /// </summary>
    public class Team
    {
        /// <summary>
        /// Gets or sets the ID.
        /// </summary>
        public string ID { get; set; }

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the channel.
        /// </summary>
        public Channel Channel { get; set; } = new Channel();
    }

    /// <summary>
    /// Every string defaults to empty rather than null, so a channel that was never set still
    /// serializes with empty values.
    /// </summary>
    public class Channel
    {
        /// <summary>
        /// Gets or sets the ID.
        /// </summary>
        public string ID { get; set; } = string.Empty;

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        public string Description { get; set; } = string.Empty;

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        public string Name { get; set; } = string.Empty;
    }

    /// <summary>
    /// Holds the stats of the source.
    /// </summary>
    public class ArchiveSourceStats
    {
        /// <summary>
        /// Gets or sets the total webs.
        /// </summary>
        public long TotalWebs { get; set; }

        /// <summary>
        /// Gets or sets the total lists.
        /// </summary>
        public long TotalLists { get; set; }

        /// <summary>
        /// Gets or sets the total items.
        /// </summary>
        public long TotalItems { get; set; }
    }

    /// <summary>
    /// Profile model.
    /// </summary>
    public class Profile
    {
        /// <summary>
        /// Gets or sets the profile name.
        /// </summary>
        [XmlAttribute("ProfileName")]
        public string Name = string.Empty;

        /// <summary>
        /// Gets or sets the authentication mode.
        /// </summary>
        [XmlAttribute("AuthenticationMode")]
        public Pelvera.SharePoint.Core.SPAuthenticationMode AuthenticationMode;
    }

    /// <summary>
    /// Metadata model.
    /// </summary>
    public class Metadata
    {
        /// <summary>
        /// Gets or sets the metadata name.
        /// </summary>
        [XmlAttribute]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the metadata value.
        /// </summary>
        [XmlAttribute]
        public string Value { get; set; }
    }
}
