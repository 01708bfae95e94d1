/*
 * XML wrapper for a list of taxonomy details, written as a TaxonomyDetails element with one
 * TaxonomyDetail child per entry.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Pelvera.SharePoint.Core.Taxonomy.Models;

namespace Core.Archive.Models
{
    [Serializable]
    [XmlType("Taxonomy", Namespace = "http://schemas.vyapin.com/archiver/taxonomy/")]
    public class Taxonomy
    {
        [XmlArray("TaxonomyDetails")]
        [XmlArrayItem("TaxonomyDetail")]
        public List<TaxonomyDetails> Details { get; set; }
    }
}
