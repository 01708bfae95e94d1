using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Threading.Tasks;

namespace Core.Restore
{
    public sealed partial class SPFileRestore
    {
        /// <summary>
        /// True when the target site holds a file at the server-relative url, so it is there to
        /// be replaced.
        /// </summary>
        private async Task<bool> CheckFileLockAsync(string fileUrl)
        {
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    File file = clientContext.Web.GetFileByServerRelativeUrl(fileUrl);
                    clientContext.Load(file);
                    await clientContext.ExecuteQueryAsync();
                    return file.Exists;
                }
            }
            catch (ServerException)
            {
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileRestore", "CheckFileLockAsync", fileUrl, ex.Message);
            }
            return false;
        }
    }
}
