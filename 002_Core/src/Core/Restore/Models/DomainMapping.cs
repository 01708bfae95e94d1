/*
 * Pairs a source string with a target string, serialized as XML attributes Source and Target, both
 * empty by default.
 */
using System.Xml.Serialization;

namespace Core.Restore.Models
{
    public class DomainMapping
    {
        [XmlAttribute("Source")]
        public string Source = string.Empty;

        [XmlAttribute("Target")]
        public string Target = string.Empty;
    }
}
