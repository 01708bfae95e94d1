/*
 * Builds restore requests by pairing an item selected in the archive explorer with a target
 * selected in the SharePoint explorer. The constructor keeps the snap folder path, the timestamp
 * name and the credentials, and wraps the credential context in a ContextContainer. Most
 * properties pass through to the list and breadcrumb view models owned by the SharePoint and
 * archive explorer page view models. AddItemToRestoreCommand reads both selections and derives the
 * source's relative folder from the snap folder path. It then builds a RestoreSource and a
 * RestoreTarget and adds the resulting RestoreItem to the SharePoint explorer's restore list.
 */
namespace Manager.ViewModel
{
    #region Namespaces

    using System;
    using Core;
    using Core.Restore.Models;
    using Core.ViewModel;

    #endregion Namespaces

    public class RestoreExplorerPageViewModel : ViewModelBase
    {
        #region Member Variables

        private Core.ViewModel.RelayCommand addItemForRestoreCommand;
        private string timeStampName;
        /// <summary>
        /// Its length is the prefix cut off archive item paths to make them relative to the snap.
        /// </summary>
        private string snapFolderPath;
        private SPCredentialViewModel spCredentialViewModel;
        private ContextContainer contextContainer;
        private SharePointExplorerPageViewModel spExplorerPageViewModel;
        private SnapshotsPageViewModel snapshotsDownloaderPageViewModel;
        private ArchiveExplorerPageViewModel archiveExplorerViewModel;
        private SharePointBreadcrumbControlViewModel sharepointBreadcrumbViewModel;
        private SharePointListViewModel sharepointMasterListViewModel;

        #endregion Member Variables

        #region Constructor

        public RestoreExplorerPageViewModel(SPCredentialViewModel spCredentialViewModel, string snapFolderPath, string timeStampName)
        {
            this.timeStampName = timeStampName;
            this.snapFolderPath = snapFolderPath;

            // The context is taken from the credential view model once, at construction.
            this.contextContainer = new ContextContainer(spCredentialViewModel.Context);
            this.sharepointBreadcrumbViewModel = new SharePointBreadcrumbControlViewModel(this.spExplorerPageViewModel);
            this.sharepointMasterListViewModel = new SharePointListViewModel(this.spExplorerPageViewModel);

            this.spCredentialViewModel = spCredentialViewModel;
        }

        #endregion Constructor

        #region Properties

        public System.Windows.Input.ICommand AddItemToRestoreCommand
        {
            get
            {
                // The command is built on first access and the same instance is returned after
                // that.
                if (this.addItemForRestoreCommand == null)
                    this.addItemForRestoreCommand = new Core.ViewModel.RelayCommand(async obj =>
                    {
                        var relativePath = string.Empty;
                        // Both selections are read each time the command runs, not when the
                        // command is created.
                        var selectedArchiveItem = this.ArchiveMasterListViewModel.SelectedItem;
                        var selectedSPItem = this.SharepointMasterListViewModel.SelectedItem;

                        // This branch requires ListItemPath to begin with snapFolderPath and to
                        // contain a backslash after it. If no backslash remains, Substring throws.
                        if (!string.IsNullOrWhiteSpace(selectedArchiveItem?.ListItemPath))
                        {
                            // Example: with snapFolderPath "C:\Snaps\S1" and the path
                            // "C:\Snaps\S1\Web\Docs\a.txt", this leaves "\Web\Docs\a.txt".
                            relativePath = selectedArchiveItem?.ListItemPath.Substring(this.snapFolderPath.Length); // Trim away the parent snap directory
                            // Continuing the example, cutting at the last backslash leaves
                            // "\Web\Docs".
                            relativePath = relativePath.Substring(0, relativePath.LastIndexOf('\\')); // Trim the item name
                        }
                        else
                        {
                            // Here the path is null, empty or whitespace, and relativePath takes
                            // that value unchanged.
                            relativePath = selectedArchiveItem?.ListItemPath;
                        }

                        // Nothing is added unless both an archive item and a SharePoint item are
                        // selected.
                        if (selectedArchiveItem != null && selectedSPItem != null)
                        {
                            // Fields taken from ArchiveWeb or ArchiveList fall back to Guid.Empty,
                            // empty strings or DateTime.Now when those are null. The ItemType name
                            // must also be a RestoreSourceType member name, or Enum.Parse throws.
                            var restoreSource = new RestoreSource
                            {
                                WebID = selectedArchiveItem.ArchiveWeb != null ? selectedArchiveItem.ArchiveWeb.ID : Guid.Empty,
                                ListID = selectedArchiveItem.ArchiveList != null ? selectedArchiveItem.ArchiveList.ID : Guid.Empty,
                                ItemName = selectedArchiveItem?.Name,

                                Type = (RestoreSourceType)Enum.Parse(typeof(RestoreSourceType), selectedArchiveItem?.ItemType.ToString()),
                                AbsolutePath = selectedArchiveItem?.AbsolutePath,
                                RelativePath = relativePath,
                                Title = selectedArchiveItem.ArchiveList != null ? selectedArchiveItem.ArchiveList.Title : string.Empty,
                                Description = selectedArchiveItem.ArchiveList != null ? selectedArchiveItem.ArchiveList.Description : string.Empty,
                                LastModifiedOn = selectedArchiveItem.ArchiveList != null ? selectedArchiveItem.ArchiveList.LastItemModifiedDate : DateTime.Now,
                                ListConfigFolderPath = selectedArchiveItem.ArchiveList != null ? selectedArchiveItem.ArchiveList.ElementFolderPath : string.Empty,
                                WebConfigFolderPath = selectedArchiveItem.ArchiveWeb != null ? selectedArchiveItem.ArchiveWeb.ElementFolderPath : string.Empty
                            };

                            // The target type is always List at this point, and its Url is awaited
                            // before the target is built.
                            var restoreTarget = new RestoreTarget
                            {
                                ID = selectedSPItem.UniqueID,
                                ParentWebUrl = selectedSPItem.AssociatedWeb?.Url,
                                Url = await selectedSPItem.Url,
                                Type = RestoreTargetType.List,
                                Title = selectedSPItem.DisplayName,
                                Description = selectedSPItem.Description
                            };

                            // The target's category overrides the source type parsed above. Site
                            // collections and webs become Web, libraries and lists become List,
                            // and other categories keep the parsed type. Example: an archive list
                            // dropped on a web target is restored as a Web.
                            switch (selectedSPItem.ItemCategory)
                            {
                                case SharePointItemCategory.SiteCollections:
                                case SharePointItemCategory.Web:
                                    restoreSource.Type = RestoreSourceType.Web;
                                    break;
                                case SharePointItemCategory.Library:
                                case SharePointItemCategory.List:
                                    restoreSource.Type = RestoreSourceType.List;
                                    break;
                                default:
                                    break;
                            }

                            var restoreItem = new RestoreItem(restoreSource, restoreTarget);
                            // The new item goes into the restore list owned by the SharePoint
                            // explorer page view model.
                            this.SPExplorerPageViewModel.RestoreItemsViewModel.AddItem(restoreItem);
                        }
                    });
                return this.addItemForRestoreCommand;
            }
        }

        /// <summary>
        /// This is read through the SharePoint explorer page view model on each access.
        /// </summary>
        public SharePointBreadcrumbControlViewModel SharepointBreadcrumbViewModel
        {
            get { return this.spExplorerPageViewModel.BreadcrumbViewModel; }
        }

        public SharePointListViewModel SharepointMasterListViewModel
        {
            get { return this.spExplorerPageViewModel.MasterListViewModel; }
        }

        /// <summary>
        /// AddItemToRestoreCommand takes its archive selection from this list.
        /// </summary>
        public ArchiveListViewModel ArchiveMasterListViewModel
        {
            get { return this.archiveExplorerViewModel.MasterListViewModel; }
        }

        public ContextContainer ContextContainer
        {
            get { return contextContainer; }
        }

        public SharePointExplorerPageViewModel SPExplorerPageViewModel
        {
            get { return this.spExplorerPageViewModel; }
        }

        public ArchiveExplorerPageViewModel ArchiveExplorerViewModel
        {
            get { return this.archiveExplorerViewModel; }
        }

        public ArchiveBreadcrumbViewModel ArchiveBreadcrumbViewModel
        {
            get { return this.archiveExplorerViewModel.BreadcrumbViewModel; }
        }

        #endregion Properties
    }
}
