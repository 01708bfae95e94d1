/*
 * Serializable settings object that carries only the user data folder path, which
 * ProductConfigurationManager reads and writes as XML.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Core.Utilities;

namespace Core
{

    #region ProductConfiguration

    [Serializable]
    [XmlRootAttribute()]
    public class ProductConfiguration
    {
        public ProductConfiguration()
        {
            // The default is the common documents folder plus the product folder.
            CommonUserDataFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver");
        }

        #region Data
        [XmlElement("CommonUserDataFolderPath")]
        public string CommonUserDataFolderPath { get; set; }

        #endregion
    }

    #endregion
}
