using Core.FileSystem;
using Core.Restore;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using Pelvera.SharePoint.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ContentTypeRestore
{
    internal sealed partial class ListItemRestore
    {
        /// <summary>
        /// True when the target list holds an item with the archived id in the given folder. An
        /// id the list does not hold counts as not existing.
        /// </summary>
        private async Task<bool> FileExistsAsync(string folderUrl, string itemId)
        {
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    ListItem listItem = clientContext.Web.Lists.GetByTitle(this.TargetList.Title).GetItemById(itemId);
                    clientContext.Load(listItem);
                    await clientContext.ExecuteQueryAsync();
                    return string.Equals(Convert.ToString(listItem["FileDirRef"]).TrimEnd('/'), folderUrl.TrimEnd('/'), StringComparison.InvariantCultureIgnoreCase);
                }
            }
            catch (ServerException)
            {
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "FileExistsAsync", new string[] { folderUrl, ex.Message });
            }
            return false;
        }

        /// <summary>
        /// Writes a later archived version onto the item the first version created (SyncState),
        /// so the target item gains one version per archived one. Field matching follows
        /// RestoreListItemAsync: display name, then internal name, never hidden or read-only; its
        /// author, editor and times are stamped as RestoreListItemAsync stamps them.
        /// </summary>
        private async Task RestoreFileVersionAsync(FileSystemInfoCache fileSystemInfoCache)
        {
            if (this.SyncState == -1)
                return;
            try
            {
                using (ClientContext clientContext = this.CreateSiteClientContext())
                {
                    ListItem listItem = clientContext.Web.Lists.GetByTitle(this.TargetList.Title).GetItemById(this.SyncState);
                    this.FieldNameMap = await fileSystemInfoCache.Properties;
                    this.RemoveReadOnlyProperties();
                    IList<SPFieldCache> fields = await this.TargetList.Fields;
                    foreach (string key in this.FieldNameMap.Keys)
                    {
                        if (string.Equals(key, "Attachments", StringComparison.InvariantCultureIgnoreCase) || key.StartsWith("_Moderation", StringComparison.InvariantCultureIgnoreCase))
                            continue;
                        SPFieldCache field = fields.FirstOrDefault(d => string.Equals(d.DisplayName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField)
                            ?? fields.FirstOrDefault(d => string.Equals(d.InternalName, key, StringComparison.InvariantCultureIgnoreCase) && !d.Hidden && !d.ReadOnlyField);
                        if (field != null)
                            listItem[field.InternalName] = this.FieldNameMap[key];
                    }
                    await this.StampAuthorAndTimesAsync(listItem, fileSystemInfoCache, fileSystemInfoCache.ContainingList.ListMetadata);
                    listItem.Update();
                    await clientContext.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListItemRestore", "RestoreFileVersionAsync", new string[] { fileSystemInfoCache.FullName, ex.Message });
                this.UpdateRestoreStatusAsync(this.FileInfoCache, RestoreStatus.Failed, RestoreItemType.ListItem, this.RestoreUrl);
            }
        }
    }
}
