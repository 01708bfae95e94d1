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
        /// Adds the site column just created on the target web to the live target list the caller
        /// loaded, whatever its title.
        /// </summary>
        private async Task AddFieldAsync(ArchiveFieldCache archiveField, List targetList)
        {
            try
            {
                using (ClientContext context = _client.CreateClientContext())
                {
                    List list = context.Web.Lists.GetById(targetList.Id);
                    Field field = context.Web.Fields.GetByInternalNameOrTitle(archiveField.InternalName);
                    list.Fields.Add(field);
                    list.Update();
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFieldRestore", "AddFieldAsync", archiveField.InternalName, ex.Message);
            }
        }
    }
}
