/*
 * Backs one row of an archive detail view, built either from an archive browser item or from a
 * search hit, and copies that item's file-system cache, its list, web, team and channel caches,
 * and its snapshot details. Callers then fill the rows with LoadItemProperties, which reads the
 * item's own properties or the list settings, collects attachments and decides whether restore is
 * offered, or with LoadItemPropertiesAsync, which adds an author and message pair. Both run their
 * work on a thread-pool task and log exceptions instead of rethrowing them. The two commands hand
 * the item to the container's history and properties panels.
 */
using Core.Archive;
using Core.Archive.Teams;
using Core.FileSystem;
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using Pelvera.SharePoint.Core;
using Manager.View;
using System.Collections;

namespace Manager.ViewModel
{
    public class ArchiveDetailViewItemViewModel :ViewModelBase
    {
        private string _name;
        private string _fullName;
        private string _versionText;
        private string _attachMentText;
        private string _snapFolderPath;
        private string _snapName;
        private string _repoName;
        /// <summary>
        /// Search text passed to every ArchiveItemProperty created here; it stays null when the row
        /// comes from the archive browser constructor.
        /// </summary>
        private string _search;
        private DateTime _snapTime;
        private RelayCommand _showVersionsCommand;
        private RelayCommand _showPropertiesCommand;
        /// <summary>
        /// Starts hidden and stays hidden unless LoadItemProperties finds a list or search item
        /// that allows restore.
        /// </summary>
        private bool _addToRestoreCommandVisible = false;
        private bool _addToExportCommandVisible;
        private ObservableCollection<ArchiveItemProperty> _itemProperties;
        private ObservableCollection<AttachmentItemProperty> _attachments;
        private readonly FileSystemInfoCache _itemCache;

        private readonly ArchiveTeamCache _archiveTeam;
        private readonly ArchiveWebCache _archiveWeb;
        private readonly ArchiveChannelCache _archiveChannel;
        private ArchiveListViewItemModel _archiveListViewItemModel;
        private SearchListViewItemModel _searchListViewItemModel;
        private readonly ArchiveListCache _archiveList;
        private readonly ArchiveDetailViewModel _containerViewModel;
        private bool _showAttachments = false;

        /// <summary>
        /// Creates the two collections up front, so bindings always see a non-null list, even
        /// before anything is loaded.
        /// </summary>
        public ArchiveDetailViewItemViewModel()
        {
            _itemProperties = new ObservableCollection<ArchiveItemProperty>();
            _attachments = new ObservableCollection<AttachmentItemProperty>();
        }

        /// <summary>
        /// Snapshot folder, repository, snap name and time come from the container's explorer view
        /// model, because a browser item sits inside the snapshot that is currently open.
        /// </summary>
        public ArchiveDetailViewItemViewModel(ArchiveDetailViewModel containerViewModel, ArchiveListViewItemModel listViewItemModel)
            : this()
        {
            _containerViewModel = containerViewModel;
            _itemCache = listViewItemModel.FileSystemObject;
            _name = listViewItemModel.Name;
            _fullName = listViewItemModel.FileSystemObject.FullName;

            _archiveList = listViewItemModel.ArchiveList;
            _archiveWeb = listViewItemModel.ArchiveWeb;
            _archiveTeam = listViewItemModel.ArchiveTeam;
            _archiveChannel = listViewItemModel.ArchiveChannel;
            _archiveListViewItemModel = listViewItemModel;
            _snapFolderPath = containerViewModel.ExplorerViewModel.SnapFolderPath;
            _repoName = containerViewModel.ExplorerViewModel.Repo.Name;
            _snapName = containerViewModel.ExplorerViewModel.SnapName;
            _snapTime = containerViewModel.ExplorerViewModel.SnapTime;
        }

        /// <summary>
        /// A search hit can come from any snapshot, so the snapshot details are read from the hit
        /// itself. Team and channel are left null here.
        /// </summary>
        public ArchiveDetailViewItemViewModel(ArchiveDetailViewModel containerViewModel, SearchListViewItemModel listViewItemModel, string searchText)
            : this()
        {
            _search = searchText;
            _containerViewModel = containerViewModel;
            _itemCache = listViewItemModel.FileSystemObject;
            _name = listViewItemModel.Name;
            _fullName = listViewItemModel.FileSystemObject.FullName;
            _archiveList = listViewItemModel.ArchiveList;
            _archiveWeb = listViewItemModel.ArchiveWeb;
            _searchListViewItemModel = listViewItemModel;
            _snapFolderPath = listViewItemModel.SnapFolderPath;
            _repoName = listViewItemModel.RepoName;
            _snapName = listViewItemModel.SnapName;
            _snapTime = listViewItemModel.SnapTime;
        }

        /// <summary>
        /// Adds the author and message rows on a thread-pool task, and returns once they are added
        /// or the failure has been logged.
        /// </summary>
        internal async Task LoadItemPropertiesAsync()
        {
            await Task.Run(async () => await LoadTeamProperties());
        }

        /// <summary>
        /// Fills ItemProperties from the item's cached properties. With selectedFields null it adds
        /// every key and value as it is. Otherwise it adds only the fields that can be mapped and
        /// are present, named by their display name. It also collects attachments and sets restore
        /// visibility. Any exception is logged and the rows added so far are kept.
        /// </summary>
        internal async Task LoadItemProperties(IEnumerable<ArchiveFieldCache> selectedFields)
        {
            // The total counts the latest version plus all earlier ones. For example, two stored
            // earlier versions give 3 and "3 versions found", and none gives "1 version found".
            // This writes the backing field, so no VersionText change notification is raised.
            if (_itemCache.IsLatestVersion)
                _versionText = ArchiveText(_itemCache.FileVersions.Count + 1) == null ? "" : ArchiveText(_itemCache.FileVersions.Count + 1);

            await Task.Run(async () =>
            {
                try
                {
                    var properties = await _itemCache.Properties;
                    // When the item has no properties of its own, the list's settings are shown
                    // instead. The loop below then adds nothing more, because the dictionary is
                    // empty.
                    if (properties.Count() == 0 && _archiveList != null)
                    {
                        await LoadListProperties();
                    }

                    if (selectedFields == null)
                    {
                        foreach (var itemProperty in properties)
                        {
                            _itemProperties.Add(new ArchiveItemProperty(itemProperty.Key, itemProperty.Value, _search));
                        }
                    }
                    else
                    {
                        foreach (var fieldCache in selectedFields)
                        {
                            // A field that cannot be mapped, or whose internal name has no value
                            // in the dictionary, is skipped without adding an empty row.
                            if (await fieldCache.CanMapFieldAsync())
                            {
                                var item = string.Empty;
                                if (properties.TryGetValue(fieldCache.InternalName, out item))
                                {
                                    _itemProperties.Add(new ArchiveItemProperty(fieldCache.DisplayName, item, _search));
                                }
                            }
                        }
                    }

                    // Attachments are only considered when a non-empty field selection is given
                    // and the item belongs to a generic list. In every other case ShowAttachments
                    // keeps its current value.
                    if (selectedFields != null && _archiveList != null && _archiveList.BaseType == SPBaseType.GenericList && selectedFields.Count() > 0)
                    {
                        if ((await _itemCache.Attachments).Count > 0 && !_itemCache.IsDirectory)
                        {
                            ShowAttachments = true;
                            // Attachment numbering starts at 1. For example, two stored paths
                            // become two rows numbered 1 and 2, and each row shows only the file
                            // name part of its path.
                            int count = 1;
                            foreach (var attFile in (await _itemCache.Attachments))
                            {
                                var fileName = System.IO.Path.GetFileName(attFile);
                                _attachments.Add(new AttachmentItemProperty(fileName.ToString(), attFile, count++));
                            }
                        }
                        else
                        {
                            ShowAttachments = false;
                        }
                    }

                    if (_archiveListViewItemModel != null)
                    {
                        // Restore is hidden for repository and snapshot nodes, and for anything
                        // that carries a team or channel. For example, an ordinary list item
                        // without a team or channel gets the restore option.
                        if (_archiveListViewItemModel.ItemType == ArchiveListViewItemType.ArchiveRepository ||
                            _archiveListViewItemModel.ItemType == ArchiveListViewItemType.ArchiveSnap ||
                            _archiveChannel != null ||
                            _archiveTeam != null
                            )
                        {
                            AddToRestoreCommandVisible = false;
                        }
                        else
                        {
                            AddToRestoreCommandVisible = true;
                        }
                    }
                    else if (_searchListViewItemModel != null)
                    {
                        // Search hits can always be restored. A row with neither source model
                        // keeps the default hidden state.
                        AddToRestoreCommandVisible = true;
                    }
                }

                catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailViewItemViewModel", "LoadItemProperties", ex.Message); }
            });
        }

        /// <summary>
        /// The lazy pattern removes each tag by its shortest match. For example, "&lt;p&gt;Hi
        /// &lt;b&gt;there&lt;/b&gt;&lt;/p&gt;" becomes "Hi there". The dot does not match a
        /// newline, so a tag that spans lines is left in place. A null input throws
        /// ArgumentNullException.
        /// </summary>
        public string StripHTML(string input)
        {
            return Regex.Replace(input, "<.*?>", String.Empty);
        }

        /// <summary>
        /// Adds the list's settings as name and value rows in a fixed order. The content-type flag
        /// is awaited before any row is added, so if reading it fails, no row is added at all and
        /// the failure is logged.
        /// </summary>
        private async Task LoadListProperties()
        {
            try
            {
                bool enableContentType = await _archiveList.ContentTypesEnabled;
                _itemProperties.Add(new ArchiveItemProperty("Title", _archiveList.Title, _search));
                _itemProperties.Add(new ArchiveItemProperty("EnableAttachments", _archiveList?.EnableAttachments.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("EnableVersioning", _archiveList?.EnableVersioning.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("EnableMinorVersions", _archiveList?.EnableMinorVersion.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("ItemCount", _archiveList?.ItemCount.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("LastItemModifiedDate", _archiveList?.LastItemModifiedDate.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("Description", _archiveList?.Description, _search));
                _itemProperties.Add(new ArchiveItemProperty("Hidden", _archiveList?.Hidden.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("EnableModeration", _archiveList?.EnableModeration.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("entityTypeName", _archiveList?.EntityTypeName, _search));
                _itemProperties.Add(new ArchiveItemProperty("ContentTypesEnabled", enableContentType.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("ForceCheckOut", _archiveList?.ForceCheckout.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("Id", _archiveList?.ID.ToString(), _search));
                _itemProperties.Add(new ArchiveItemProperty("BaseType", _archiveList?.BaseType.ToString(), _search));
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailViewItemViewModel", "LoadListProperties", ex.Message); }
        }

        /// <summary>
        /// Uses only the first property pair, taking its key as the author and its HTML-stripped
        /// value as the message. With no properties, FirstOrDefault gives a pair with a null value,
        /// StripHTML throws, and the failure is logged without adding any row.
        /// </summary>
        private async Task LoadTeamProperties()
        {
            try
            {
                var keyPair = (await _itemCache.Properties).FirstOrDefault();

                var html = StripHTML(keyPair.Value);
                _itemProperties.Add(new ArchiveItemProperty("Author :", keyPair.Key, _search,true));
                _itemProperties.Add(new ArchiveItemProperty("Message :", html, _search,true));
            }
            catch (Exception ex) { ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailViewItemViewModel", "LoadTeamProperties", ex.Message); }
        }
        /// <summary>
        /// Returns a singular or plural phrase for one or more versions, and an empty string for
        /// zero or a negative count.
        /// </summary>
        private string ArchiveText(int versionCount)
        {
            if (versionCount > 1) return string.Format("{0} versions found", versionCount);
            else if (versionCount == 1) return string.Format("{0} version found", versionCount);
            else return string.Empty;
        }

        /// <summary>
        /// Follows the same rule as ArchiveText: a singular or plural phrase for a positive count,
        /// and an empty string otherwise.
        /// </summary>
        private string ArchiveAttachment(int versionCount)
        {
            if (versionCount > 1) return string.Format("{0} attachments found", versionCount);
            else if (versionCount == 1) return string.Format("{0} attachment found", versionCount);
            else return string.Empty;
        }

        public FileSystemInfoCache ItemCache
        {
            get { return _itemCache; }
        }

        public ArchiveWebCache ArchiveWeb
        {
            get { return _archiveWeb; }
        }

        public ArchiveListCache ArchiveList
        {
            get { return _archiveList; }
        }

        public ArchiveTeamCache ArchiveTeam
        {
            get { return _archiveTeam; }
        }

        public ArchiveChannelCache ArchiveChannel
        {
            get { return _archiveChannel; }
        }

        public string Name
        {
            get { return this._name; }
            // The value is first converted by the item cache's GetTitleValue, so the stored name
            // can differ from what was assigned. This needs _itemCache, which the parameterless
            // constructor leaves null.
            set
            {
                this._name = _itemCache.GetTitleValue(value);
                this.OnPropertyChanged("Name");
            }
        }

        public string FullName
        {
            get { return this._fullName; }
            set
            {
                this._fullName = value;
                this.OnPropertyChanged("FullName");
            }
        }

        public ObservableCollection<ArchiveItemProperty> ItemProperties
        {
            get { return this._itemProperties; }
            // Replacing the whole collection raises a change notification, while adding rows
            // relies on the collection's own change events.
            set
            {
                this._itemProperties = value;
                this.OnPropertyChanged("ItemProperties");
            }
        }

        public ObservableCollection<AttachmentItemProperty> Attachments
        {
            get { return this._attachments; }
            set
            {
                this._attachments = value;
                this.OnPropertyChanged("Attachments");
            }
        }

        public string VersionText
        {
            get { return this._versionText; }
            set
            {
                this._versionText = value;
                this.OnPropertyChanged("VersionText");
            }
        }

        public string AttachMentText
        {
            get { return this._attachMentText; }
            set
            {
                this._attachMentText = value;
                this.OnPropertyChanged("AttachMentText");
            }
        }

        public ArchiveDetailViewModel ContainerViewModel
        {
            get { return _containerViewModel; }
        }

        /// <summary>
        /// The command is created on first access and then reused. Its parameter must be a row view
        /// model, and the history panel is toggled with that row's item cache, not with this
        /// instance's.
        /// </summary>
        public ICommand ShowVersionsCommand
        {
            get
            {
                return this._showVersionsCommand ?? (this._showVersionsCommand = new RelayCommand(param =>
                {
                    if (param is ArchiveDetailViewItemViewModel)
                    {
                        ArchiveDetailViewItemViewModel item = param as ArchiveDetailViewItemViewModel;
                        _containerViewModel.HistoryViewModel.ToggleHistoryPanelCommand.Execute(item._itemCache);
                    }
                    else
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailViewItemViewModel", "ShowVersionsCommand", "Parameter is not in the expected format");
                    }
                }));
            }
        }

        /// <summary>
        /// This command checks the parameter's type but passes this instance to the properties
        /// panel. A parameter of the wrong type is logged, and nothing is toggled.
        /// </summary>
        public ICommand ShowPropertiesCommand
        {
            get
            {
                return this._showPropertiesCommand ?? (this._showPropertiesCommand = new RelayCommand(param =>
                {
                    if (param is ArchiveDetailViewItemViewModel)
                    {
                        _containerViewModel.PropertiesViewModel.TogglePropertiesPanelCommand.Execute(this);
                    }
                    else
                    {
                        ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveDetailViewItemViewModel", "ShowVersionsCommand", "Parameter is not in the expected format");
                    }
                }));
            }
        }

        public bool AddToRestoreCommandVisible
        {
            get
            {
                return this._addToRestoreCommandVisible;
            }
            set
            {
                this._addToRestoreCommandVisible = value;
                this.OnPropertyChanged("AddToRestoreCommandVisible");
            }
        }

        public bool AddToExportCommandVisible
        {
            get
            {
                return this._addToExportCommandVisible;
            }
            set
            {
                this._addToExportCommandVisible = value;
                this.OnPropertyChanged("AddToExportCommandVisible");
            }
        }

        /// <summary>
        /// Set by the browser constructor. Together with SearchListViewItemModel, it decides which
        /// restore rule LoadItemProperties applies.
        /// </summary>
        public ArchiveListViewItemModel ArchiveListViewItemModel
        {
            get
            {
                return _archiveListViewItemModel;
            }

            set
            {
                _archiveListViewItemModel = value;
            }
        }

        public SearchListViewItemModel SearchListViewItemModel
        {
            get
            {
                return _searchListViewItemModel;
            }

            set
            {
                _searchListViewItemModel = value;
            }
        }

        /// <summary>
        /// Plain properties with no change notification, so updating them after binding does not
        /// refresh the view.
        /// </summary>
        public string SnapFolderPath
        {
            get
            {
                return _snapFolderPath;
            }
            set
            {
                _snapFolderPath = value;
            }
        }

        public string SnapName
        {
            get
            {
                return _snapName;
            }
            set
            {
                _snapName = value;
            }
        }

        public string RepoName
        {
            get { return _repoName; }
            set { _repoName = value; }
        }

        public DateTime SnapTime
        {
            get { return _snapTime; }
            set { _snapTime = value; }
        }

        /// <summary>
        /// Raises a change notification, because LoadItemProperties sets it from the background
        /// task once it knows whether attachments exist.
        /// </summary>
        public bool ShowAttachments
        {
            get
            {
                return this._showAttachments;
            }
            set
            {
                this._showAttachments = value;
                this.OnPropertyChanged("ShowAttachments");
            }
        }
    }
}
