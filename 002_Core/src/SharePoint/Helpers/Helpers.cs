/*
 * Holds internal extension helpers: posting a JSON body with the context's form digest, hashing a
 * stream with MD5, and reading or checking XPath nodes. Hashing failures are logged and returned
 * as an empty string instead of being thrown.
 */
using System;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

using Pelvera.SharePoint.Core;

using System.Xml.XPath;

using Diagnostics2;

namespace SharePoint.Helpers
{
    internal static class RestHelper
    {
        internal static async Task<HttpResponseMessage> PostJsonAsync(this SPClaimsContext context, string requestBody, string requestUri)
        {
            var content = new StringContent(requestBody, Encoding.UTF8);

            var headers = content.Headers;

            // The digest is awaited from the context before the post and sent as the
            // X-RequestDigest header.
            headers.Add("X-RequestDigest", await context.GetFormDigestAsync());

            content.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/json");
            // The final content type is application/json;odata=verbose, replacing the text/plain
            // type that StringContent sets by default.
            content.Headers.ContentType.Parameters.Add(new NameValueWithParametersHeaderValue("odata", "verbose"));

            return await context.PostAsync(requestUri, content);
        }
    }
}

namespace SharePoint.Helpers
{
    internal static class HashHelper
    {
        internal static string ComputeContentHash(this System.IO.Stream fileStream, bool returnBase64 = true)
        {
            try
            {
                using (var md5 = new System.Security.Cryptography.MD5CryptoServiceProvider())
                {
                    // Rewinds to the start, so the stream must be seekable; a non-seekable stream
                    // throws here, and the catch logs it and returns an empty string.
                    fileStream.Position = 0;
                    var bytes = md5.ComputeHash(fileStream);

                    if (returnBase64)
                    {
                        return Convert.ToBase64String(bytes);
                    }
                    else
                    {
                        // Hex output uses two uppercase digits per byte, so the 16-byte MD5 hash
                        // becomes 32 characters, with byte 0x0A written as "0A".
                        StringBuilder sb = new StringBuilder(1024);

                        for (int i = 0; i < bytes.Length; i++)
                        {
                            sb.AppendFormat("{0:X2}", bytes[i]);
                        }

                        return sb.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "Utilities", "GetContentMD5",
                    ex.Message);
            }

            return string.Empty;
        }
    }

    internal static class XPathExtensions
    {
        public static string GetNodeValueOrEmpty(this XPathNavigator navigator)
        {
            if (navigator != null)
            {
                return navigator.Value;
            }
            return string.Empty;
        }

        public static XPathNavigator EnsureAvailability(this XPathNavigator navigator, string name)
        {
            if (navigator == null)
            {
                // Uses the caller's name as the parameter name, so a missing XML node fails at
                // once here instead of surfacing later as a null dereference.
                throw new ArgumentNullException(name, "The specified node is not available");
            }

            return navigator;
        }
    }
}
