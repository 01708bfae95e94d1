// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core): writes model objects in the Atom/OData form SharePoint's REST service answers with.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace Pelvera.SharePoint.Core
{
    /// <summary>Property bag of one Atom entry (d:Name elements under m:properties).</summary>
    internal sealed class AtomProperties : List<KeyValuePair<string, object>>
    {
        public void Add(string name, object value) => Add(new KeyValuePair<string, object>(name, value));
    }

    /// <summary>A complex OData value (m:type="...") with its own d: children.</summary>
    internal sealed class AtomComplex
    {
        public string Type;
        public AtomProperties Properties = new AtomProperties();
    }

    internal static class Atom
    {
        public const string AtomNs = "http://www.w3.org/2005/Atom";
        public const string DataNs = "http://schemas.microsoft.com/ado/2007/08/dataservices";
        public const string MetaNs = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";

        static readonly XNamespace a = AtomNs, d = DataNs, m = MetaNs;

        /// <summary>An entry: &lt;entry&gt;&lt;id/&gt;&lt;category term="type"/&gt;&lt;content&gt;&lt;m:properties&gt;…</summary>
        public static XElement Entry(string baseUrl, string id, string type, AtomProperties properties)
        {
            return new XElement(a + "entry",
                new XAttribute(XNamespace.Xmlns + "d", DataNs),
                new XAttribute(XNamespace.Xmlns + "m", MetaNs),
                new XAttribute(XNamespace.Xml + "base", baseUrl ?? string.Empty),
                new XElement(a + "id", id ?? string.Empty),
                new XElement(a + "category", new XAttribute("term", type ?? string.Empty), new XAttribute("scheme", "http://schemas.microsoft.com/ado/2007/08/dataservices/scheme")),
                new XElement(a + "updated", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)),
                new XElement(a + "content", new XAttribute("type", "application/xml"), Properties(properties)));
        }

        /// <summary>A feed of entries; a next link, when given, is the feed's last child (the caller's paging reads it there).</summary>
        public static XElement Feed(string baseUrl, string id, IEnumerable<XElement> entries, string nextLink = null)
        {
            var feed = new XElement(a + "feed",
                new XAttribute(XNamespace.Xmlns + "d", DataNs),
                new XAttribute(XNamespace.Xmlns + "m", MetaNs),
                new XAttribute(XNamespace.Xml + "base", baseUrl ?? string.Empty),
                new XElement(a + "id", id ?? string.Empty),
                new XElement(a + "title"),
                new XElement(a + "updated", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)));
            foreach (var entry in entries)
            {
                entry.Attributes().Where(x => x.IsNamespaceDeclaration || x.Name == XNamespace.Xml + "base").Remove();
                feed.Add(entry);
            }
            if (nextLink != null) feed.Add(new XElement(a + "link", new XAttribute("rel", "next"), new XAttribute("href", nextLink)));
            return feed;
        }

        public static XElement Properties(AtomProperties properties) => new XElement(m + "properties", properties.Select(p => Property(p.Key, p.Value)));

        static XElement Property(string name, object value)
        {
            var e = new XElement(d + ElementName(name));
            switch (value)
            {
                case null:
                    e.Add(new XAttribute(m + "null", "true"));
                    break;
                case string s:
                    e.Value = s;
                    break;
                case bool b:
                    e.Add(new XAttribute(m + "type", "Edm.Boolean"), b ? "true" : "false");
                    break;
                case int i:
                    e.Add(new XAttribute(m + "type", "Edm.Int32"), i.ToString(CultureInfo.InvariantCulture));
                    break;
                case long l:
                    e.Add(new XAttribute(m + "type", "Edm.Int64"), l.ToString(CultureInfo.InvariantCulture));
                    break;
                case double f:
                    e.Add(new XAttribute(m + "type", "Edm.Double"), f.ToString(CultureInfo.InvariantCulture));
                    break;
                case Guid g:
                    e.Add(new XAttribute(m + "type", "Edm.Guid"), g.ToString());
                    break;
                case DateTime t:
                    e.Add(new XAttribute(m + "type", "Edm.DateTime"), t.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture));
                    break;
                case AtomComplex c:
                    e.Add(new XAttribute(m + "type", c.Type));
                    e.Add(c.Properties.Select(p => Property(p.Key, p.Value)));
                    break;
                // Every enumerable is typed Collection(Edm.String) here and each element is
                // written as text. SharePoint's REST service names the element type instead, for
                // example Collection(Edm.Int32) for lookup ids. String values never reach this
                // case, because the string case above matches them first.
                case IEnumerable list:
                    e.Add(new XAttribute(m + "type", "Collection(Edm.String)"));
                    foreach (var item in list) e.Add(new XElement(d + "element", Convert.ToString(item, CultureInfo.InvariantCulture)));
                    break;
                default:
                    e.Value = Convert.ToString(value, CultureInfo.InvariantCulture);
                    break;
            }
            return e;
        }

        /// <summary>A property name as REST writes it: a valid name stays as it is (internal names come encoded already); another is encoded.</summary>
        static string ElementName(string name)
        {
            try { return XmlConvert.VerifyNCName(name); }
            catch (XmlException) { return XmlConvert.EncodeLocalName(name); }
        }

        /// <summary>The prefixes the callers' XPath uses: a (Atom), d (data), m (metadata); no default namespace, so an unprefixed attribute reads with it.</summary>
        public static XmlNamespaceManager CreateNamespaces()
        {
            var ns = new XmlNamespaceManager(new NameTable());
            ns.AddNamespace("a", AtomNs);
            ns.AddNamespace("atom", AtomNs);
            ns.AddNamespace("d", DataNs);
            ns.AddNamespace("m", MetaNs);
            return ns;
        }
    }
}
