/*
 * Names a profile and its SPAuthenticationMode, both as XML attributes, with Name written under
 * ProfileName.
 */
using System.Xml.Serialization;
using Pelvera.SharePoint.Core;

namespace Core.Restore.Models
{
    public class Profile
    {
        [XmlAttribute("ProfileName")]
        public string Name = string.Empty;

        [XmlAttribute("AuthenticationMode")]
        public SPAuthenticationMode AuthenticationMode;
    }
}
