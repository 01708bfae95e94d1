// Part of the SharePoint stand-in: URL helpers of the site model (server-relative URL comparison and joining).
using System;

namespace SharePointStandIn
{
    public static class UrlUtil
    {
        /// <summary>The URL without a trailing slash ("/" stays "/"), decoded.</summary>
        public static string Trim(string url)
        {
            if (string.IsNullOrEmpty(url)) return url;
            url = Uri.UnescapeDataString(url);
            return url.Length > 1 ? url.TrimEnd('/') : url;
        }

        /// <summary>The server-relative part of an absolute URL (a server-relative URL is returned as it is).</summary>
        public static string ServerRelative(string url)
        {
            if (Uri.TryCreate(url, UriKind.Absolute, out var u) && (u.Scheme == Uri.UriSchemeHttp || u.Scheme == Uri.UriSchemeHttps))
                return Trim(u.AbsolutePath);
            return Trim(url);
        }

        public static bool SameUrl(string a, string b) =>
            string.Equals(Trim(ServerRelative(a)), Trim(ServerRelative(b)), StringComparison.OrdinalIgnoreCase);

        /// <summary>True when url is the folder/web itself or lies below it.</summary>
        public static bool IsUnder(string url, string parent)
        {
            string u = Trim(ServerRelative(url)) ?? "", p = Trim(ServerRelative(parent)) ?? "";
            if (p == "/" || p == "") return true;
            return u.Equals(p, StringComparison.OrdinalIgnoreCase) || u.StartsWith(p + "/", StringComparison.OrdinalIgnoreCase);
        }

        public static string Combine(string folder, string name)
        {
            folder = Trim(folder) ?? "";
            if (string.IsNullOrEmpty(name)) return folder;
            return folder.EndsWith("/") ? folder + name : folder + "/" + name;
        }
    }
}
