/*
 * Holds four flags, each serialized as an XML element; any flag whose element is absent keeps its
 * default of true.
 */
using System.Xml.Serialization;

namespace Core.Restore.Models
{
    public class FallBackOptions
    {
        [XmlElement] public bool LookupFieldFallback = true;

        [XmlElement] public bool TaxonomyFieldFallback = true;

        [XmlElement] public bool BCSFieldFallback = true;

        [XmlElement] public bool CalculatedFieldFallback = true;
    }
}
