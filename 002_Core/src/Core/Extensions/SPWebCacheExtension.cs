/*
 * Adds two helpers to SPWebCache. One mounts the web only while its ID is still the empty Guid.
 * The other posts a login name to the site's ensureuser REST endpoint and builds an
 * SPPrincipalCache from the properties node of the XML response.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml.XPath;

using Diagnostics2;
using Newtonsoft.Json;
using SharePoint.Helpers;
using Pelvera.SharePoint.Core;

namespace Core.Extensions
{
    public static class SPWebCacheExtension
    {
        public static Task MountIfRequiredAsync(this SPWebCache web)
        {
            // An empty ID counts as not yet mounted; otherwise SPClaimsContext.DelayTask is
            // returned, so callers can await either branch the same way.
            if (web.ID.Equals(Guid.Empty))
                return web.MountAsync();
            return SPClaimsContext.DelayTask;
        }

        public static async Task<SPPrincipalCache> EnsureUserAsync(this SPWebCache web, string loginName)
        {
            try
            {
                HttpResponseMessage response = await web.Context.PostJsonAsync(JsonConvert.SerializeObject(new { logonName = loginName }),
                    string.Format("{0}/_api/web/ensureuser", web.Url));

                try
                {
                    if (response.IsSuccessStatusCode)
                    {
                        web.Context.CacheFormDigestIfAvailable(response);

                        var doc = new XPathDocument(await response.Content.ReadAsStreamAsync());
                        // The body is parsed as XML, not JSON, and the first m:properties element
                        // is selected with the context's namespace map.
                        return new SPPrincipalCache(doc.CreateNavigator().SelectSingleNode(
                            "//m:properties", SPClaimsContext.DefaultNamespaces));
                    }
                }
                finally
                {
                    if (response != null)
                    {
                        response.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestApiHelper", "EnsureUserAsync", ex.Message);
            }
            // A non-success status yields null, and so does any exception, which is logged by its
            // message only, so callers must check for null.
            return null;
        }
    }
}
