using Core.Archive;
using Diagnostics2;
using Microsoft.SharePoint.Client;
using System;
using System.Threading.Tasks;

namespace ContentTypeRestore
{
    internal partial class FieldRestorer
    {
        /// <summary>
        /// Adds the site column just created on the target web to the restored list, found by the
        /// archived list's title as CreateSingleLineOfTextFieldAsync finds it.
        /// </summary>
        private async Task AddFieldAsync(ArchiveFieldCache archiveField, ArchiveListCache archiveList)
        {
            try
            {
                using (ClientContext context = _client.CreateClientContext())
                {
                    List list = context.Web.Lists.GetByTitle(archiveList.Title);
                    Field field = context.Web.Fields.GetByInternalNameOrTitle(archiveField.InternalName);
                    list.Fields.Add(field);
                    list.Update();
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "AddFieldAsync", archiveField.InternalName, archiveList.Title, ex.Message);
            }
        }
    }
}
