// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.Extensions): the string, date, XML and URL helpers its callers use.
using System;
using System.Xml;

namespace Pelvera.SharePoint.Core.Extensions
{
    public static class StringExtension
    {
        /// <summary>Doubles each double quote, as a CSV or XPath literal needs.</summary>
        public static string EscapeDoubleQuote(string value) => value?.Replace("\"", "\"\"") ?? string.Empty;
    }

    public static class CoreExtensions
    {
        /// <summary>The value as text in double quotes, inner quotes doubled (a CSV field).</summary>
        public static string DoubleQuoted(this object value) => "\"" + StringExtension.EscapeDoubleQuote(Convert.ToString(value)) + "\"";

        /// <summary>The value as text in double quotes (a query literal), inner quotes doubled.</summary>
        public static string Quoted(this string value) => DoubleQuoted(value);

        public static DateTime TrimMilliseconds(this DateTime value) => new DateTime(value.Ticks - value.Ticks % TimeSpan.TicksPerSecond, value.Kind);

        public static string GetAttributeValueOrEmpty(this XmlElement element, string name) => element?.GetAttribute(name) ?? string.Empty;

        /// <summary>The absolute URL of a server-relative path on the host of <paramref name="site"/>, with spaces and the like escaped.</summary>
        public static string SanitizeUrl(this Uri site, string serverRelativeUrl)
        {
            if (string.IsNullOrEmpty(serverRelativeUrl)) return site.GetLeftPart(UriPartial.Path);
            if (Uri.TryCreate(serverRelativeUrl, UriKind.Absolute, out var absolute) && absolute.Scheme.StartsWith("http")) return absolute.AbsoluteUri;
            return new Uri(new Uri(site.GetLeftPart(UriPartial.Authority)), "/" + serverRelativeUrl.TrimStart('/')).AbsoluteUri;
        }

        /// <summary>The URL with its path escaped (spaces and the like), as a request needs it.</summary>
        public static string SanitizeUrl(this string url)
        {
            if (string.IsNullOrEmpty(url)) return url;
            return Uri.TryCreate(url, UriKind.Absolute, out var absolute) ? absolute.AbsoluteUri : Uri.EscapeUriString(url);
        }
    }
}
