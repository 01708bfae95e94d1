/*
 * Restores one archived SharePoint list into a target list. ExecuteAsync resolves the target's
 * root relative address, keeps only the field mappings that belong to this archive list, then
 * walks the archive folder recursively and hands each file or folder to ProcessEntryAsync, which
 * builds an SPItemRestore and runs it. Each stage catches its own exceptions and logs the message
 * instead of rethrowing it. The walk stops once the restore client's handler reports that it
 * cannot proceed or has no licensed units.
 */
namespace Core.Restore
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using Pelvera.SharePoint.Core;

    /// <summary>
    /// Represents class to restore a SharePoint list.
    /// </summary>
    public sealed class SPListRestore
    {
        /// <summary>
        /// RFB.
        /// </summary>
        internal RestoreFieldsBag FieldsBag;
        /// <summary>
        /// Represents list of mapped fields.
        /// </summary>
        internal List<MappedFieldCache> MappedFields = new List<MappedFieldCache>();
        internal Dictionary<string, string> FieldValues;
        /// <summary>
        /// Represents the target list.
        /// </summary>
        private readonly SPListCache targetList;
        /// <summary>
        /// Represents RESTORECLIENT object.
        /// </summary>
        private readonly RestoreClient restoreClient;
        /// <summary>
        /// Represents the object for <see cref="Core.Archive.ArchiveListCache"/>.
        /// </summary>
        internal readonly Core.Archive.ArchiveListCache ArchiveList;
        /// <summary>
        /// Created once in the constructor for archive folder traversal and used by every call to
        /// TraverseAsync.
        /// </summary>
        private Core.FileSystem.FileSystemTraversor traverser;
        /// <summary>
        /// Holds the item restore for the entry being processed and is replaced for each file or
        /// folder the traversal visits.
        /// </summary>
        private SPItemRestore currentItem;
        /// <summary>
        /// Represents the root relative path location in target site.
        /// </summary>
        private string rootRelativeAddress = string.Empty;

        /// <summary>
        /// Initializes a new instance of the <see cref="SPListRestore"/> class.
        /// </summary>
        /// <param name="client">RESTORECLIENT.</param>
        /// <param name="targetList"><see cref="SPListCache"/>.</param>
        /// <param name="archiveList"><see cref="Core.Archive.ArchiveListCache"/>.</param>
        /// <param name="fieldsBag">RFB.</param>
        public SPListRestore(RestoreClient client, SPListCache targetList, Core.Archive.ArchiveListCache archiveList, RestoreFieldsBag fieldsBag)
        {
            this.restoreClient = client;
            this.targetList = targetList;
            this.ArchiveList = archiveList;
            this.FieldsBag = fieldsBag;
            traverser = Core.FileSystem.FileSystemTraversorFactory.CreateTraversor(Core.FileSystem.FileSystemFolderTraversalType.ArchiveFolderTraversal);
        }

        /// <summary>
        /// Restore a SharePoint list.
        /// </summary>
        public async Task ExecuteAsync()
        {
            try
            {
                /* List operations. */
                this.rootRelativeAddress = await this.restoreClient.GetRelativeAddressAsync(this.targetList);
                // Runs before the traversal, so the mappings are already narrowed to this archive
                // list when any SPItemRestore is created with this instance.
                this.LoadMappedFields();
                await this.TraverseAsync();
            }
            catch (Exception ex)
            {
                // Errors are logged with an empty GUID and not rethrown, so callers cannot tell
                // from the returned task whether the restore failed.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListRestore", "ExecuteAsync", ex.Message);
            }
        }

        /// <summary>
        /// Gets list of mapped field cache.
        /// </summary>
        private void LoadMappedFields()
        {
            try
            {
                // When no fields bag was supplied, MappedFields keeps its initial empty list;
                // otherwise it keeps only mappings whose archive field's parent list ID equals
                // this archive list's ID.
                if (this.FieldsBag != null)
                    this.MappedFields = this.FieldsBag.AllMappedFields.Where(i => object.Equals(i.ArchiveFieldCache.ParentList.ID, this.ArchiveList.ID)).ToList();
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListRestore", "GetFieldsAsync", ex.Message);
            }
        }

        /// <summary>
        /// Checks whether the archived list template can be restored.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> IsRestorableAsync()
        {
            // The template is awaited because SPListTemplate is exposed as an awaitable value.
            var template = await this.ArchiveList.SPListTemplate;
            // Returns false when the base template is any of the types listed in this condition,
            // and true for every other template.
            if (template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.GenericList ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.DiscussionBoard ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.GenericList ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.Events ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.Announcements ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.MicroFeed ||
                template.BaseTemplate == Pelvera.SharePoint.Core.SPListTemplateType.Tasks)
                return false;
            return true;
        }

        private bool CanProceed()
        {
            // Both checks must pass: the handler must allow the restore to continue and must still
            // have licensed units.
            if (!this.restoreClient.Handler.CanProceed || !this.restoreClient.Handler.HaveLicensedUnits)
                return false;
            return true;
        }

        private async Task TraverseAsync()
        {
            try
            {
                // Visits both files and folders in every subfolder, matching all names with the
                // *.* pattern, and calls ProcessEntryAsync once for each entry.
                await traverser.TraverseAsync(ArchiveList, Core.FileSystem.FileSystemTraversalOption.Files | Core.FileSystem.FileSystemTraversalOption.Folders | Core.FileSystem.FileSystemTraversalOption.Recursive, ProcessEntryAsync, "*.*");
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPListRestore", "TraverseAsync", ex.Message);
            }
        }

        private async Task<Core.FileSystem.FileSystemTraversalCallbackResult> ProcessEntryAsync(Core.FileSystem.FileSystemInfoCache sourceInfo, string relativeAddress, Core.FileSystem.NameLiteral nameLiteral)
        {
            // For a folder target with a real root, the entry's path is placed under that root.
            // For example, root /sites/a/Docs/ and entry /f/x.txt become /sites/a/Docs/f/x.txt. An
            // empty root or / leaves the path unchanged.
            if (this.restoreClient.currentItem.Target.Type == Core.Restore.Models.RestoreTargetType.Folder && !string.IsNullOrEmpty(this.rootRelativeAddress) && this.rootRelativeAddress != "/")
                relativeAddress = this.rootRelativeAddress.TrimEnd('/') + '/' + relativeAddress.TrimStart('/');
            if (this.CanProceed())
            {
                // In a library, a non-directory entry is restored as a file. In any other list it
                // is restored as a list item. Directories are restored as folders in both cases.
                if (sourceInfo.ContainingList.BaseType == Pelvera.SharePoint.Core.SPBaseType.Library)
                {
                    this.currentItem = SPItemRestore.CreateInstance(this.restoreClient, sourceInfo, this.targetList, sourceInfo.IsDirectory ? Core.Restore.Models.RestoreSourceType.Folder : Core.Restore.Models.RestoreSourceType.File, this, relativeAddress);
                    await this.currentItem.RestoreItemCoreAsync();
                }
                else
                {
                    this.currentItem = SPItemRestore.CreateInstance(this.restoreClient, sourceInfo, this.targetList, sourceInfo.IsDirectory ? Core.Restore.Models.RestoreSourceType.Folder : Core.Restore.Models.RestoreSourceType.ListItem, this, relativeAddress);
                    await this.currentItem.RestoreItemCoreAsync();
                }
                // Continue lets the traversal move to the next entry, while Break stops the whole
                // walk the first time CanProceed fails.
                return Core.FileSystem.FileSystemTraversalCallbackResult.Continue;
            }
            else
                return Core.FileSystem.FileSystemTraversalCallbackResult.Break;
        }

        /// <summary>
        /// Uses the same test as the filter in LoadMappedFields. The IDs are compared with
        /// object.Equals, so two null IDs count as a match.
        /// </summary>
        private bool IsMappedToArchiveList(MappedFieldCache i) => object.Equals(i.ArchiveFieldCache.ParentList.ID, this.ArchiveList.ID);
    }
}
