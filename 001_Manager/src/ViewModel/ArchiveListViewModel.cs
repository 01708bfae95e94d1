/*
 * Drives the list pane of an archive explorer by filling one shared observable collection with
 * repositories, the snapshots of one repository, the archived files and folders under a path, or
 * Teams channel messages with their replies and attachments. Each loader clears the collection and
 * sets the column layout on the calling thread, then adds items from a Task.Run worker while
 * holding m_padlock. For folder paths, two file-system traversors raise events that set the web,
 * list, team and channel cache fields, and traversal callbacks read those fields to build each
 * item. Selecting an item refreshes the detail pane, and opening one dispatches on the parameter's
 * type to one of the loaders.
 */
using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.Archive.Teams;
using Core.Export.Teams;
using Core.FileSystem;
using Core.Utilities;
using Core.ViewModel;
using Manager.Pages;
using Manager.Utilities;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace Manager.ViewModel
{
    /// <summary>
    /// Keeps the per-folder context (web, list, team and channel caches plus the team flag) in
    /// fields instead of passing it down. The traversal callbacks therefore read whatever the
    /// latest ExecuteItemSelectChange call or traversor event left in those fields.
    /// </summary>
    public class ArchiveListViewModel : ViewModelBase
    {
        private ObservableCollection<ArchiveListViewItemModel> m_archiveItems;
        private ArchiveListViewItemModel m_selectedItem;
        private RelayCommand m_onItemOpenCommand;
        private bool m_isFocused;
        private bool m_isRestoreMenuButton;
        /// <summary>
        /// Every add to and clear of m_archiveItems takes this lock, and the constructor registers
        /// the same object with WPF.
        /// </summary>
        private object m_padlock = new object();
        private string m_currentPath = string.Empty;
        private readonly ArchiveExplorerPageViewModel m_explorerViewModel;
        private readonly FileSystemTraversor m_fileSystemTraversor;
        private readonly FileSystemTraversor m_teamsTraversor;
        private readonly SnapSizeCalculatorService m_snapSizeCalculatorService;
        /// <summary>
        /// Holds the ids of reply messages already placed under a parent. Top-level loading skips
        /// these ids, so a reply is not listed twice. No method here clears the set, so a recorded
        /// id stays skipped for the life of this view model.
        /// </summary>
        private readonly HashSet<string> m_loadedMessages;
        private static readonly Task s_completedTask = Task.Delay(1);
        private ArchiveWebCache m_webCache;
        private ArchiveListCache m_listCache;
        private ArchiveTeamCache m_teamCache;
        private ArchiveChannelCache m_channelCache;
        /// <summary>
        /// Set either by ExecuteItemSelectChange or by a team archive file found during the archive
        /// traversal. It decides whether the Teams traversal runs.
        /// </summary>
        private bool m_isTeamTraversor;
        private bool m_isTeamMessageLoaded;

        /// <summary>
        /// Leaves the explorer view model and both traversors null. Only the other constructor sets
        /// them, and the loaders and the selection logic need them.
        /// </summary>
        public ArchiveListViewModel()
        {
            m_archiveItems = new ObservableCollection<ArchiveListViewItemModel>();
            // Items are added from Task.Run threads, so the collection is bound to m_padlock for
            // WPF. Adds and clears take the same lock so they cannot overlap a view read.
            BindingOperations.EnableCollectionSynchronization(m_archiveItems, m_padlock);
            m_loadedMessages = new HashSet<string>();
            m_snapSizeCalculatorService = new SnapSizeCalculatorService();
        }

        /// <summary>
        /// Subscribes to the traversor events once. The handlers fire while TraverseAsync runs and
        /// overwrite the cache fields that the item callbacks read next.
        /// </summary>
        public ArchiveListViewModel(ArchiveExplorerPageViewModel explorerViewModel) : this()
        {
            m_explorerViewModel = explorerViewModel;
            m_fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
            m_teamsTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.TeamsFolderTraversal);
            // The as-casts store null when an element does not have the announced type, and
            // LoadArchiveExplorerItemsAsync then skips items while m_webCache is null.
            m_fileSystemTraversor.ArchiveFileFound += (sender, e) =>
            {
                if (e.ElementType == ArchiveElementType.List) m_listCache = e.Element as ArchiveListCache;
                else if (e.ElementType == ArchiveElementType.Web) m_webCache = e.Element as ArchiveWebCache;
            };
            // This only raises the flag. Because ExecuteItemSelectChange checks the flag after the
            // archive traversal finishes, finding a team file there makes the same call go on to
            // run the Teams traversal.
            m_fileSystemTraversor.TeamArchiveFileFound += (sender, e) =>
            {
                m_isTeamTraversor = true;
            };
            // Teams elements come only from the Teams traversor, and they feed the team and
            // channel arguments of every channel item.
            m_teamsTraversor.TeamArchiveFileFound += (sender, e) =>
            {
                if (e.ElementType == ArchiveElementType.Team) m_teamCache = e.Element as ArchiveTeamCache;
                else if (e.ElementType == ArchiveElementType.Channel) m_channelCache = e.Element as ArchiveChannelCache;
            };
        }

        public ObservableCollection<ArchiveListViewItemModel> ArchiveItems
        {
            get => m_archiveItems;
            set
            {
                m_archiveItems = value;
                HandlePropertyChange(nameof(ArchiveItems));
            }
        }

        /// <summary>
        /// A null value clears the detail pane at once. A non-null value starts the background
        /// detail load described below.
        /// </summary>
        public ArchiveListViewItemModel SelectedItem
        {
            get => m_selectedItem;
            set
            {
                m_selectedItem = value;
                HandlePropertyChange(nameof(SelectedItem));
                if (value == null)
                {
                    ExplorerViewModel.DetailViewModel.CurrentItem = null;
                    return;
                }
                // The detail work runs off the calling thread. It reads value rather than
                // m_selectedItem, so a selection cleared meanwhile does not reach it.
                _ = Task.Run(async () =>
                {
                    // Hides the triple-dot menu on every item, then shows it on the selected item
                    // unless that item is a repository.
                    foreach (var item in ArchiveItems) item.TripleDotVisibility = false;
                    if (value.ItemType == ArchiveListViewItemType.ArchiveRepository) value.TripleDotVisibility = false;
                    else value.TripleDotVisibility = true;

                    // The restore menu button is hidden for snapshots and repositories. For a file
                    // or folder item it is shown.
                    if (value.ItemType == ArchiveListViewItemType.ArchiveSnap
                    || value.ItemType == ArchiveListViewItemType.ArchiveRepository) IsRestoreMenuButton = false;
                    else IsRestoreMenuButton = true;

                    ExplorerViewModel.Initialize(value.Repo, value.Snap);
                    var currentItem = new ArchiveDetailViewItemViewModel(ExplorerViewModel.DetailViewModel, value);
                    // CurrentItem is assigned only after initialization finishes, so the detail
                    // view never shows a half-built item, and only while the item is still the
                    // selected one, so a slower earlier task does not overwrite a newer item.
                    await currentItem.LoadItemProperties(ExplorerViewModel.SelectedFields);
                    if (m_selectedItem == value) ExplorerViewModel.DetailViewModel.CurrentItem = currentItem;
                });
            }
        }

        public string CurrentPath
        {
            get => m_currentPath;
            set
            {
                m_currentPath = value;
                HandlePropertyChange(nameof(CurrentPath));
            }
        }

        public bool IsFocused
        {
            get => m_isFocused;
            set
            {
                m_isFocused = value;
                HandlePropertyChange(nameof(IsFocused));
            }
        }

        public bool IsRestoreMenuButton
        {
            get => m_isRestoreMenuButton;
            set
            {
                m_isRestoreMenuButton = value;
                HandlePropertyChange(nameof(IsRestoreMenuButton));
            }
        }
        /// <summary>
        /// Read-only and raises no change notification, so bindings see its value only when they
        /// next read it.
        /// </summary>
        public bool IsTeamTraversor
        {
            get => m_isTeamTraversor;
        }

        public bool IsTeamMessagesLoaded
        {
            get => m_isTeamMessageLoaded;
            set
            {
                m_isTeamMessageLoaded = value;
                HandlePropertyChange(nameof(IsTeamMessagesLoaded));
            }
        }

        /// <summary>
        /// The command is created on first access and reused after that.
        /// </summary>
        public ICommand ItemOpenCommand => m_onItemOpenCommand ?? (m_onItemOpenCommand = new RelayCommand(OnItemOpen));

        public ArchiveExplorerPageViewModel ExplorerViewModel => m_explorerViewModel;

        /// <summary>
        /// Replaces all four caches with the arguments. A call with a path only, as from a string
        /// parameter, nulls them all, so the archive traversal runs and its events supply the
        /// caches. Teams columns are used only when both team and channel are given. For example, a
        /// team with no channel gives Standard columns, skips the archive traversal because the
        /// team is set, yet still runs the Teams traversal because the flag is true.
        /// </summary>
        internal Task ExecuteItemSelectChange(string path, ArchiveWebCache web = null, ArchiveListCache list = null, ArchiveTeamCache team = null, ArchiveChannelCache channel = null)
        {
            m_webCache = web;
            m_listCache = list;
            m_teamCache = team;
            m_channelCache = channel;
            m_isTeamTraversor = (m_teamCache != null || m_channelCache != null);

            // Clears the list on the calling thread before the worker starts, so the view never
            // mixes old and new folder items.
            lock (m_padlock) m_archiveItems.Clear();

            if (m_teamCache != null && m_channelCache != null)
            {
                m_explorerViewModel.PageViewService.PrepareListView(ListViewColumnGroupType.Teams);
            }
            else
            {
                m_explorerViewModel.PageViewService.PrepareListView(ListViewColumnGroupType.Standard);
            }

            return Task.Run(async () =>
            {
                // When the path is not a directory, nothing is loaded. The list stays empty and
                // the selection is left unchanged.
                if (m_fileSystemTraversor.IsDirectory(path))
                {
                    // A bare drive such as "D:" becomes "D:\". Other paths are kept as they are.
                    CurrentPath = path.EndsWith(":") ? $@"{path}\" : path;
                    if (m_teamCache == null && m_channelCache == null)
                    {
                        // The traversal callback discards the filter and name arguments. Only the
                        // file information reaches the item loader.
                        await m_fileSystemTraversor.TraverseAsync(
                            m_currentPath,
                            FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders,
                            async (a, e, m) => await LoadArchiveExplorerItemsAsync(a),
                            "*.*");
                    }

                    if (m_isTeamTraversor)
                    {
                        await m_teamsTraversor.TraverseAsync(
                            m_currentPath,
                            FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders,
                            async (a, e, m) => await LoadTeamsContentAsync(a, e, m),
                            "*.*");
                    }

                    // Runs after both traversals have finished, so the first item added is
                    // selected. An empty list yields null, which clears the detail pane.
                    SelectedItem = ArchiveItems.FirstOrDefault();
                }
            });
        }

        /// <summary>
        /// Every path returns Continue, so a failing entry is logged and the traversal goes on.
        /// Items are skipped until a web cache is known. The awaited SiteId becomes the item's web
        /// URL.
        /// </summary>
        private async Task<FileSystemTraversalCallbackResult> LoadArchiveExplorerItemsAsync(FileSystemInfoCache sourceInfo)
        {
            try
            {
                if (m_webCache == null) return FileSystemTraversalCallbackResult.Continue;

                var archiveWebUrl = await m_webCache?.SiteId ?? string.Empty;
                var newArchiveItem = new ArchiveListViewItemModel(this, sourceInfo, archiveWebUrl, m_webCache, m_listCache);
                newArchiveItem.PropertyCollection.Add("Add this item to restore list");
                newArchiveItem.PropertyCollection.Add("Export this item");
                newArchiveItem.PropertyCollection.Add("Open Source Location");
                newArchiveItem.PropertyCollection.Add("Open Permissions");
                // Only the latest version of an entry gets the version history and properties menu
                // entries. Older versions keep the four base entries.
                if (sourceInfo.IsLatestVersion)
                {
                    newArchiveItem.PropertyCollection.Add("Version history");
                    newArchiveItem.PropertyCollection.Add("Properties");
                }
                lock (m_padlock) m_archiveItems.Add(newArchiveItem);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveListViewModel), nameof(LoadTeamsContentAsync), ex.Message);
            }
            return FileSystemTraversalCallbackResult.Continue;
        }

        /// <summary>
        /// Folders whose Extension reads "File Folder" in any letter case are skipped. Other
        /// directories are added with only the two base menu entries. Files are read as message
        /// JSON, and a message whose id is already recorded as a reply is skipped.
        /// </summary>
        private async Task<FileSystemTraversalCallbackResult> LoadTeamsContentAsync(FileSystemInfoCache sourceInfo, string filter, NameLiteral nameLiteral)
        {
            // Traverse the content of a teams channel
            try
            {
                var item = new ArchiveListViewItemModel(this, sourceInfo, m_teamCache, m_channelCache);
                if (string.Equals(item.Extension, "File Folder", StringComparison.InvariantCultureIgnoreCase))
                    return FileSystemTraversalCallbackResult.Continue;
                if (!sourceInfo.IsDirectory)
                {
                    dynamic jsonObject = await GetJsonObjectAsync(sourceInfo);
                    var messageInfo = new MessageInfo(jsonObject, false);
                    if (m_loadedMessages.Contains(messageInfo.Id)) return FileSystemTraversalCallbackResult.Continue;

                    // A missing lastModifiedDateTime leaves an empty timestamp. That value fails
                    // TryParse below, so it stays empty.
                    item.TimeStamp = jsonObject?.lastModifiedDateTime ?? string.Empty;
                    item.From = jsonObject?.from?.user?.displayName;
                    item.Content = StripHTML(Convert.ToString(jsonObject?.body?.content));

                    // The raw text is parsed with invariant culture and treated as UTC when it
                    // carries no zone. The parsed value is converted to local time and re-rendered
                    // in the current culture. Unparsable text is kept as it is.
                    if (DateTime.TryParse(item.TimeStamp, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out DateTime tsResult))
                    {
                        item.TimeStamp = tsResult.ToString();
                    }

                    // Get Attachments
                    foreach (var attachment in jsonObject.attachments)
                    {
                        string attachmentName = string.Empty;
                        try
                        {
                            // Set as soon as the message has one attachment entry, even if
                            // building that entry then fails.
                            item.ShowAttachments = true;
                            attachmentName = attachment.name;
                            // The message file path with every ".json" removed becomes a folder
                            // named after the message. For example, "Ch\m1.json" with attachment
                            // "a.png" gives "Ch\m1\a.png".
                            var attachmentFilePath = sourceInfo.FullName.Replace(".json", "") + @"\" + attachment.name;
                            item.Attachments.Add(new ChannelAttachmentItemModel { AttachmentName = attachment.name, AttachmentPath = attachmentFilePath });
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveListViewModel), nameof(LoadTeamsContentAsync), "Populating attachments", attachmentName ?? "Attachment name is NULL or empty", ex.Message);
                        }
                    }

                    // Reads the same message file a second time through the item's absolute path,
                    // and loads its replies.
                    await ExecuteAsyncFunction(item);
                }

                item.PropertyCollection.Add("Export this item");
                item.PropertyCollection.Add("Open Source Location");
                lock (m_padlock) m_archiveItems.Add(item);
                item = null;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveListViewModel), nameof(LoadTeamsContentAsync), ex.Message);
            }

            return FileSystemTraversalCallbackResult.Continue;
        }

        /// <summary>
        /// Builds a regular-traversal file cache for the item's path, parses it, and loads replies
        /// only when the message id is not already in m_loadedMessages. Failures are logged and do
        /// not reach the caller.
        /// </summary>
        internal async Task ExecuteAsyncFunction(ArchiveListViewItemModel item)
        {
            try
            {
                var file = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal).CreateFileCache(item.AbsolutePath);

                dynamic jsonObject = await GetJsonObjectAsync(file);
                var messageInfo = new MessageInfo(jsonObject, false);
                if (!m_loadedMessages.Contains(messageInfo.Id)) await CheckIfReplyMessagesAsync(messageInfo, item);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSChannelExport", "ExecuteMessageAsync", ex.Message);
            }
        }

        /// <summary>
        /// The non-greedy pattern removes each tag on its own: "&lt;p&gt;Hi
        /// &lt;b&gt;you&lt;/b&gt;&lt;/p&gt;" becomes "Hi you". Entities such as "&amp;amp;" are
        /// left as they are.
        /// </summary>
        public string StripHTML(string input)
        {
            return Regex.Replace(input, "<.*?>", string.Empty);
        }

        #region Teams Reply Messages
        /// <summary>
        /// Looks for a folder named after the message id inside the current channel's content
        /// folder. Each JSON file in it holds an array of reply ids, and every reply is read from
        /// "&lt;id&gt;.json" in the channel folder.
        /// </summary>
        private async Task CheckIfReplyMessagesAsync(MessageInfo info, ArchiveListViewItemModel item)
        {
            try
            {
                var messagesFolderPath = Path.Combine(m_teamsTraversor.ContainingChannel.ElementContentFolderPath, info.Id);
                foreach (FileSystemInfoCache messagesFile in m_fileSystemTraversor.EnumerateFiles(messagesFolderPath, "*.json"))
                {
                    // Orders the reply ids by their string form with the default comparer. Neither
                    // timestamps nor file order affect it.
                    var listOfMessages = GetJsonArray(messagesFile).OrderBy(a => a.ToString());
                    foreach (var message in listOfMessages)
                    {
                        var replyMessageId = message.ToString();
                        // The id is recorded before the existence check, so a reply whose file is
                        // missing is still kept out of the top-level list.
                        m_loadedMessages.Add(replyMessageId);
                        var fsTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                        var messageFilePath = Path.Combine(m_teamsTraversor.ContainingChannel.ElementContentFolderPath, $"{replyMessageId}.json");
                        var replyMessageFile = fsTraversor.CreateFileCache(messageFilePath);
                        if (!replyMessageFile.Exists) continue;

                        // Set only once at least one reply file exists, so a parent with no
                        // readable replies does not show the reply section.
                        item.ShowReplyMessage = true;
                        dynamic jsonObject = await GetJsonObjectAsync(replyMessageFile);
                        var messageInfo = new MessageInfo(jsonObject, true);
                        string _messageContent = StripHTML(messageInfo.Message);
                        var _replyMessageAttachments = new ObservableCollection<ChannelReplyAttachmentItemModel>();
                        bool hasReplyMessageAttachment = false;

                        foreach (var attachment in jsonObject.attachments)
                        {
                            hasReplyMessageAttachment = true;
                            // Reply attachments sit under a folder named after the reply's own id
                            // in the channel content folder.
                            var attachmentFilePath = m_teamsTraversor.ContainingChannel.ElementContentFolderPath + @"\" + jsonObject.id + @"\" + attachment.name;
                            _replyMessageAttachments.Add(new ChannelReplyAttachmentItemModel
                            {
                                ReplyAttachmentName = attachment.name,
                                ReplyAttachmentPath = attachmentFilePath
                            });
                        }

                        var messageItem = new TeamReplyMessageItemModel()
                        {
                            ReplyFrom = messageInfo.From,
                            ReplyContent = _messageContent,
                            ReplyTimeStamp = messageInfo.Date,
                            ReplyAttachments = _replyMessageAttachments,
                            ShowReplyAttachments = hasReplyMessageAttachment
                        };

                        // Uses the same conversion as parent timestamps: invariant parse, UTC
                        // assumed, local current-culture text, and the raw date kept when parsing
                        // fails.
                        if (DateTime.TryParse(messageInfo.Date, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out DateTime tsResult))
                        {
                            messageItem.ReplyTimeStamp = tsResult.ToString();
                        }
                        item.ReplyMessages.Add(messageItem);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSChannelExport", "CheckIfReplyMessagesync", ex.Message);
            }
        }

        /// <summary>
        /// Returns null when the file is missing or reading fails, including when the root is not
        /// an array, because the cast's exception is caught and logged.
        /// </summary>
        internal JArray GetJsonArray(FileSystemInfoCache file)
        {
            try
            {
                if (file.Exists)
                {
                    using (var stream = file.OpenRead())
                    using (var sr = new StreamReader(stream))
                    using (var reader = new JsonTextReader(sr))
                    {
                        return (JArray)JToken.ReadFrom(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSChannelExport", "GetJsonArrayAsync", ex.Message);
            }
            return null;
        }
        /// <summary>
        /// Nothing inside is awaited, so the whole read runs synchronously before the task is
        /// returned. The result is null when the file is missing or the read fails.
        /// </summary>
        internal async Task<object> GetJsonObjectAsync(FileSystemInfoCache file)
        {
            try
            {
                if (file.Exists)
                {
                    using (var stream = file.OpenRead())
                    using (var sr = new StreamReader(stream))
                    using (var reader = new JsonTextReader(sr))
                    {
                        return JObject.ReadFrom(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "FSChannelExport", "GetJsonObjectAsync", ex.Message);
            }
            return null;
        }
        #endregion

        /// <summary>
        /// Drops the web and list caches, puts the common archive root into the breadcrumb without
        /// waiting for it, and shows each repository as soon as enumeration yields it.
        /// </summary>
        internal Task LoadRepositoriesAsync()
        {
            m_listCache = null;
            m_webCache = null;

            lock (m_padlock) m_archiveItems.Clear();
            _ = m_explorerViewModel.BreadcrumbViewModel.AddCommonArchiveRepositoryItem();
            m_explorerViewModel.Title = "All Archives";

            m_explorerViewModel.PageViewService.PrepareListView(ListViewColumnGroupType.Standard);

            return Task.Run(async () =>
            {
                await ArchiveRepository.EnumerateReposAsync(repo =>
                {
                    lock (m_padlock) m_archiveItems.Add(new ArchiveListViewItemModel(this, repo));
                });
            });
        }

        /// <summary>
        /// Each snapshot item gets its four menu entries and is shown before its size is known. The
        /// size is filled in later through the buffered size service.
        /// </summary>
        internal Task LoadRepositorySnapshotsAsync(string repoName)
        {
            m_listCache = null;
            m_webCache = null;

            lock (m_padlock) m_archiveItems.Clear();

            m_explorerViewModel.Title = repoName;
            m_explorerViewModel.PageViewService.PrepareListView(ListViewColumnGroupType.ArchiveSnaps);

            return Task.Run(async () =>
            {
                var snaps = await new ArchiveRepository(repoName).Snaps;
                foreach (var snap in snaps)
                {
                    var newArchiveItem = new ArchiveListViewItemModel(this, snap);
                    newArchiveItem.PropertyCollection.Add("Open Snapshot");
                    newArchiveItem.PropertyCollection.Add("Export this item");
                    newArchiveItem.PropertyCollection.Add("Open Archive Location");
                    newArchiveItem.PropertyCollection.Add("View Activity Log");

                    lock (m_padlock) m_archiveItems.Add(newArchiveItem);
                    await m_snapSizeCalculatorService.ExecuteAsync(newArchiveItem);
                };
            });
        }

        /// <summary>
        /// async void, so exceptions from the awaited loaders are not returned to the command. List
        /// items are handled by type: files are ignored, repositories open their snapshots, and
        /// anything else loads its folder with its own caches. Breadcrumb items pick a loader by
        /// category. A plain string loads that path with no caches.
        /// </summary>
        private async void OnItemOpen(object obj)
        {
            if (obj is ArchiveListViewItemModel)
            {
                var item = obj as ArchiveListViewItemModel;
                if (item.ItemType == ArchiveListViewItemType.File) return;

                if (item.ItemType == ArchiveListViewItemType.ArchiveRepository)
                {
                    await LoadRepositorySnapshotsAsync(item.Name);
                }
                else
                {
                    // The view titles are updated before the folder load starts, so they already
                    // reflect the opened item while its contents arrive.
                    m_explorerViewModel.UpdateViewTitleWithArchiveWeb(item.ArchiveWeb);
                    await m_explorerViewModel.UpdateViewTitleWithArchiveList(item.ArchiveList);
                    await ExecuteItemSelectChange(item.AbsolutePath, item.ArchiveWeb, item.ArchiveList, item.ArchiveTeam, item.ArchiveChannel);
                }
                // Runs only after the awaited load has finished, so the breadcrumb is updated once
                // the list is filled.
                m_explorerViewModel.BreadcrumbViewModel.ItemOpenCommand.Execute(item);
            }
            else if (obj is ArchiveBreadcrumbItemViewModel)
            {
                var item = obj as ArchiveBreadcrumbItemViewModel;
                m_explorerViewModel.UpdateViewTitleWithArchiveWeb(item.ArchiveWeb);
                await m_explorerViewModel.UpdateViewTitleWithArchiveList(item.ArchiveList);
                if (item.ItemCategory == ItemCategory.CommonArchiveFolderPath)
                    await LoadRepositoriesAsync();
                else if (item.ItemCategory == ItemCategory.ArchiveRepository)
                    await LoadRepositorySnapshotsAsync(item.Name);
                else
                    await ExecuteItemSelectChange(item.AbsolutePath, item.ArchiveWeb, item.ArchiveList, item.ArchiveTeam, item.ArchiveChannel);
            }
            else if (obj is string)
            {
                await ExecuteItemSelectChange(obj as string);
            }
            else
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveListViewModel), nameof(ItemOpenCommand), "Parameter is not in the expected format");
            }
        }

        /// <summary>
        /// Runs snapshot size lookups through the buffered base service. The constructor arguments
        /// are passed straight to that base.
        /// </summary>
        private sealed class SnapSizeCalculatorService : BufferedExecutionService<ArchiveListViewItemModel>
        {
            internal SnapSizeCalculatorService() : base("SnapSizeCalculatorService", 100, Environment.ProcessorCount, 32)
            {
            }

            protected override bool ValidateBuffering(ArchiveListViewItemModel data)
            {
                // Items whose IsLocked is true fail validation, and every other item passes.
                if (data.IsLocked) return false;
                return true;
            }

            /// <summary>
            /// The progress bar stays visible while the snapshot size is awaited, and is hidden
            /// once Length is set.
            /// </summary>
            protected override async Task OnBufferedExecution(ArchiveListViewItemModel viewModel)
            {
                viewModel.ShowProgressBar = true;
                viewModel.Length = await viewModel.Snap.SnapSize;
                viewModel.ShowProgressBar = false;
            }
        }
    }
}
