/*
 * Restores the lists of one web. It pairs each resolved entity with a target list and an archived
 * list of the same title, then runs a list restore for each pair in turn. Both list collections
 * are loaded once before the loop, and every list restore shares the fields bag passed in by the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core;

namespace Core.Restore
{
    using Core.Archive;
    using Diagnostics2;
    using System.Xml.Serialization;

    public sealed class SPWebRestore
    {
        private List<SPDependencyObject> resolvedEntities;
        private Pelvera.SharePoint.Core.SPWebCache targetWeb;
        private RestoreClient client;
        private Core.Archive.ArchiveWebCache archiveWeb;

        /// <summary>
        /// The constructor replaces this initial bag with the caller's bag.
        /// </summary>
        internal RestoreFieldsBag fieldsBag = new RestoreFieldsBag();

        public SPWebRestore(RestoreClient client, Core.Archive.ArchiveWebCache archiveWeb, Pelvera.SharePoint.Core.SPWebCache targetWeb, List<SPDependencyObject> resolvedEntities, RestoreFieldsBag fieldsBag)
        {
            this.resolvedEntities = resolvedEntities;
            this.client = client;
            this.targetWeb = targetWeb;
            this.archiveWeb = archiveWeb;
            this.fieldsBag = fieldsBag;
        }

        internal async Task ExecuteAsync2()
        {
            try
            {
                // A null entity list means nothing is restored.
                if (resolvedEntities != null)
                {
                    var spLists = await targetWeb.Lists;
                    var archiveLists = await archiveWeb.AllLists;

                    foreach (var element in resolvedEntities)
                    {
                        // Checked before each entity; once either condition fails, the remaining
                        // entities are skipped.
                        if (client.Handler.CanProceed && client.Handler.HaveLicensedUnits)
                        {
                            var entity = element;
                            // The entity's Url is compared with list titles, ignoring case; with
                            // duplicate titles the first match wins.
                            var list = spLists.FirstOrDefault(c => string.Equals(c.Title, entity.Url, StringComparison.InvariantCultureIgnoreCase));
                            var archiveList = archiveLists.FirstOrDefault(c => string.Equals(c.Title, entity.Url, StringComparison.InvariantCultureIgnoreCase));

                            // An entity missing on either side is skipped without logging.
                            if (list != null && archiveList != null)
                            {
                                Core.Archive.ArchiveListCache.SPListTemplateElements spListTemplate = await archiveList.SPListTemplate;

                                // Web page libraries are not restored here.
                                if (spListTemplate.BaseTemplate != SPListTemplateType.WebPageLibrary)
                                {
                                    // Awaited, so the lists restore one after another.
                                    await new Core.Restore.SPListRestore(client, list, archiveList, fieldsBag).ExecuteAsync();
                                }
                            }
                            list = null;
                            archiveList = null;
                        }
                        else
                            break;
                    }
                    spLists = null;
                    archiveLists = null;
                }
            }
            catch (Exception e)
            {
                // An exception from any list ends the whole loop and is logged only as a warning,
                // and the method then returns normally.
                ErrorLogger.Instance().WriteWarning(Guid.Empty, "SPWebRestore", "ExecuteAsync", e.Message);
            }
        }
    }
}
