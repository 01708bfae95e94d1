// Stand-in for the maker's SharePoint library (Pelvera.SharePoint.Core.Extensions): the client-API query retry its callers use.
using System.Net;
using System.Threading;
using Microsoft.SharePoint.Client;

namespace Pelvera.SharePoint.Core.Extensions
{
    public static class ClientContextExtension
    {
        /// <summary>
        /// Runs the queued requests; a throttled answer (429 or 503) is tried again after a delay in
        /// milliseconds that doubles each time, up to retryCount tries in all.
        /// </summary>
        public static void ExecuteQueryWithIncrementalRetry(this ClientContext context, int retryCount, int delay)
        {
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    context.ExecuteQuery();
                    return;
                }
                catch (WebException ex) when (attempt < retryCount && ex.Response is HttpWebResponse response &&
                                              ((int)response.StatusCode == 429 || (int)response.StatusCode == 503))
                {
                    Thread.Sleep(delay);
                    delay *= 2;
                }
            }
        }
    }
}
