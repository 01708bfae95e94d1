using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Threading.Tasks;

namespace ContentTypeRestore
{
    internal sealed partial class SPFolderRestore
    {
        /// <summary>
        /// True when the target site holds a folder at the server-relative url.
        /// </summary>
        private async Task<bool> FolderExistsAsync(string folderUrl)
        {
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    Folder folder = clientContext.Web.GetFolderByServerRelativeUrl(folderUrl);
                    clientContext.Load(folder);
                    await clientContext.ExecuteQueryAsync();
                    return folder.Exists;
                }
            }
            catch (ServerException)
            {
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFolderRestore", "FolderExistsAsync", new string[] { folderUrl, ex.Message });
            }
            return false;
        }
    }
}
