/*
 * Shows who holds which permission on the selected archive item in a side panel. The toggle
 * command flips the panel's visibility. When given an ArchiveDetailViewItemViewModel, it loads the
 * panel title and the permission rows by reading the item's permissions XML file from the archive,
 * then asks the view to scroll to the top. Each Role element found under a PermissionSettings
 * element becomes one ArchivePermissionModel holding a name, a principal type and a permission
 * description. Read and parse failures are logged rather than thrown, so the panel may show
 * partial rows or none.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using System.Xaml;
using System.Xml;
using System.Windows.Data;
using System.Xml.XPath;

using Core.FileSystem;
using Core.ViewModel;
using Core.Archive;
using Core;

using Pelvera.SharePoint.Core;

namespace Manager.ViewModel
{
    public sealed class ArchivePermissionsViewModel : ViewModelBase
    {
        #region Toggle Permissions Panel
        private RelayCommand _togglePermissionsPanelCommand;
        /// <summary>
        /// Returns the command that toggles the permissions panel.
        /// </summary>
        public ICommand TogglePermissionsPanelCommand
        {
            get
            {
                // The command is built on first access and cached. Loading happens on every toggle
                // with an item parameter, including one that hides the panel, and focus is set
                // last so it matches the new visibility.
                return _togglePermissionsPanelCommand ?? (_togglePermissionsPanelCommand = new RelayCommand(async (obj) =>
                {
                    this.ArchiveItemPermissionPanelVisible = !this.ArchiveItemPermissionPanelVisible;

                    if (obj is ArchiveDetailViewItemViewModel)
                    {
                        ArchiveDetailViewItemViewModel archiveDetailViewItemViewModel = obj as ArchiveDetailViewItemViewModel;
                        await LoadProperties(archiveDetailViewItemViewModel);

                        AutoScrollToTopArchiveItemPropertyPanel = true;
                    }

                    this.IsArchiveItemPermissionPanelFocused = ArchiveItemPermissionPanelVisible;
                }));
            }
        }

        private string _archiveItemName = string.Empty;
        /// <summary>
        /// Returns or sets the title of the permissions panel.
        /// </summary>
        public string ArchiveItemName
        {
            get
            {
                return _archiveItemName;
            }
            set
            {
                _archiveItemName = value;
                OnPropertyChanged("ArchiveItemName");
            }
        }

        private ObservableCollection<ArchivePermissionModel> _archiveItemPermissions;
        public ObservableCollection<ArchivePermissionModel> ArchiveItemPermissions
        {
            get
            {
                return _archiveItemPermissions;
            }
            set
            {
                _archiveItemPermissions = value;
                OnPropertyChanged("ArchiveItemPermissions");
            }
        }

        /// <summary>
        /// A null argument changes nothing, so the panel keeps its previous title and rows.
        /// Otherwise the title comes from the container's current item, not from the detail row
        /// passed in.
        /// </summary>
        private async Task LoadProperties(ArchiveDetailViewItemViewModel archiveDetailViewItemViewModel)
        {
            try
            {
                if (archiveDetailViewItemViewModel != null)
                {
                    ArchiveItemName = "Permissions - " + archiveDetailViewItemViewModel.ContainerViewModel.CurrentItem.Name;
                    // Assigning a new collection raises a change notification so the view rebinds.
                    // The collection created in the constructor, which was registered with
                    // _lockObject, is no longer the one exposed.
                    ArchiveItemPermissions = new ObservableCollection<ArchivePermissionModel>();

                    lock (_lockObject)
                    {
                        ArchiveItemPermissions.Clear();
                    }

                    // Regular folder traversal, used below only to open the permissions file as a
                    // stream.
                    FileSystemTraversor FileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                    // A web or list keeps its permissions in "permissions.xml" of its ".config"
                    // folder; a file, folder or list item in "<name>.permissions" beside it, e.g.
                    // "a.docx.permissions" or "00000015.permissions", as the archive writes them.
                    var item = archiveDetailViewItemViewModel.ItemCache;
                    string fullPath = item.IsArchiveEntity
                        ? Path.Combine(Path.GetDirectoryName(item.FullName), item.ArchiveEntity.Name.Replace(".metadata", "") + ".permissions")
                        : Path.Combine(archiveDetailViewItemViewModel.FullName + ".config", "permissions.xml");
                    
                    // When no permissions file exists, the panel stays empty and no error is
                    // logged.
                    if (FileSystemHandler.CreateHandler().CheckFileExists(fullPath))
                    {
                        using (Stream fileStream = FileSystemTraversor.CreateFileCache(fullPath).OpenRead())
                        {
                            XPathDocument xmlMetadata = new XPathDocument(fileStream);
                            XPathNavigator navigator = xmlMetadata.CreateNavigator();
                            // Every PermissionSettings element anywhere in the document is
                            // visited, with prefixes resolved through
                            // SPClaimsContext.DefaultNamespaces.
                            XPathNodeIterator iterator = navigator.Select("//PermissionSettings", SPClaimsContext.DefaultNamespaces);

                            while (iterator.MoveNext())
                            {
                                // Each PermissionSettings block is handled on its own. A failure
                                // is logged, rows added before the failure stay, and the next
                                // block is still read.
                                try
                                {
                                    var node = iterator.Current;

                                    XmlDocument doc = new XmlDocument();
                                    // The node is copied into its own XmlDocument so its Role
                                    // elements can be enumerated with the DOM API.
                                    doc.LoadXml(node.OuterXml);

                                    // GetElementsByTagName matches Role elements at any depth
                                    // under the block, by qualified name.
                                    foreach (XmlElement permission in doc.DocumentElement.GetElementsByTagName("Role"))
                                    {
                                        // Attributes are looked up in the default namespace.
                                        // GetAttribute returns an empty string for an attribute it
                                        // cannot find, so a row may have empty columns rather than
                                        // failing. Description is stored as PermissionLevels.
                                        string name = permission.GetAttribute("Name", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                        string type = permission.GetAttribute("PrincipalType", SPClaimsContext.DefaultNamespaces.DefaultNamespace);
                                        string permissionLevel = permission.GetAttribute("Description", SPClaimsContext.DefaultNamespaces.DefaultNamespace);

                                        ArchiveItemPermissions.Add(new ArchivePermissionModel()
                                        {
                                            Name = name,
                                            Type = type,
                                            PermissionLevels = permissionLevel
                                        });
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchivePropertiesViewModel-Inner", "LoadProperties", ex.Message);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Covers failures outside the per-block handler, such as a missing container item
                // or an unreadable file. Rows already added are kept.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchivePropertiesViewModel", "LoadProperties", ex.Message);
            }
        }

        private bool _autoScrollToTopArchiveItemPropertyPanel;
        public bool AutoScrollToTopArchiveItemPropertyPanel
        {
            get
            {
                return _autoScrollToTopArchiveItemPropertyPanel;
            }
            set
            {
                _autoScrollToTopArchiveItemPropertyPanel = value;
                OnPropertyChanged("AutoScrollToTopArchiveItemPropertyPanel");
            }
        }

        private bool _isArchiveItemPermissionPanelFocused;
        public bool IsArchiveItemPermissionPanelFocused
        {
            get
            {
                return _isArchiveItemPermissionPanelFocused;
            }
            set
            {
                _isArchiveItemPermissionPanelFocused = value;
                OnPropertyChanged("IsArchiveItemPermissionPanelFocused");
            }
        }

        private bool _archiveItemPermissionPanelVisible;
        public bool ArchiveItemPermissionPanelVisible
        {
            get
            {
                return _archiveItemPermissionPanelVisible;
            }
            set
            {
                _archiveItemPermissionPanelVisible = value;
                OnPropertyChanged("ArchiveItemPermissionPanelVisible");
            }
        }

        /// <summary>
        /// Lock registered in the constructor for the initial permissions collection.
        /// </summary>
        private object _lockObject = new object();

        public ArchivePermissionsViewModel()
        {
            _archiveItemPermissions = new ObservableCollection<ArchivePermissionModel>();

            BindingOperations.EnableCollectionSynchronization(_archiveItemPermissions, _lockObject);
        }
        #endregion
    }
    
    /// <summary>
    /// A plain row for the permissions list with no change notification. Its values are set once,
    /// when a Role element is read.
    /// </summary>
    public class ArchivePermissionModel
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string PermissionLevels { get; set; }
    }
}
