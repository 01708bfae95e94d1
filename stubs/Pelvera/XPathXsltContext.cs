// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.Utilities.XPathXsltContext): an XPath context with its string-equals-invariant-ignorecase function.
using System;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;

namespace Pelvera.SharePoint.Core.Utilities
{
    public class XPathXsltContext : XsltContext
    {
        public XPathXsltContext() : base(new NameTable()) { }

        public override bool Whitespace => true;

        public override int CompareDocument(string baseUri, string nextbaseUri) => string.CompareOrdinal(baseUri, nextbaseUri);

        public override bool PreserveWhitespace(XPathNavigator node) => true;

        public override IXsltContextFunction ResolveFunction(string prefix, string name, XPathResultType[] ArgTypes)
        {
            if (name == "string-equals-invariant-ignorecase") return new StringEqualsIgnoreCase();
            return null;
        }

        public override IXsltContextVariable ResolveVariable(string prefix, string name) => null;

        private sealed class StringEqualsIgnoreCase : IXsltContextFunction
        {
            public int Minargs => 2;
            public int Maxargs => 2;
            public XPathResultType ReturnType => XPathResultType.Boolean;
            public XPathResultType[] ArgTypes => new[] { XPathResultType.String, XPathResultType.String };

            public object Invoke(XsltContext xsltContext, object[] args, XPathNavigator docContext)
                => string.Equals(AsString(args[0]), AsString(args[1]), StringComparison.InvariantCultureIgnoreCase);

            private static string AsString(object arg)
            {
                if (arg is XPathNodeIterator it) return it.MoveNext() ? it.Current.Value : string.Empty;
                if (arg is XPathNavigator nav) return nav.Value;
                return Convert.ToString(arg);
            }
        }
    }
}
