/*
 * Serializable description of where an item is restored to: identity, URLs, type, site options,
 * title and description, plus an authentication profile and fallback switches.
 */
using System.Xml.Serialization;
using Core.Archive.Models;

namespace Core.Restore.Models
{
    public class RestoreTarget
    {
        [XmlElement] public string ID { get; set; }

        [XmlElement] public string ParentWebUrl { get; set; }

        [XmlElement] public string Url { get; set; }

        [XmlElement] public RestoreTargetType Type { get; set; }

        [XmlElement] public SiteOptionsType SiteOptionType;

        [XmlElement] public string Title { get; set; }

        [XmlElement] public string Description { get; set; }

        /// <summary>
        /// Both objects start as new instances, so a target built in code has an empty profile name
        /// and every fallback on.
        /// </summary>
        [XmlElement] public Profile Profile { get; set; } = new Profile();

        [XmlElement] public FallBackOptions FallBackOptions { get; set; } = new FallBackOptions();
    }
}
