/*
 * Keeps the breadcrumb trail for an archive explorer page. The trail is an ordered list of crumb
 * items, and its last entry is the location that is open. OpenItem is the entry point: it rebuilds
 * the trail from a path or repository, appends a folder crumb, or trims the trail back to a
 * clicked crumb, and in most cases then hands the target to the master list's open command. The
 * Add methods build crumbs inside Task.Run and add them while holding itemsLock, which is
 * registered with WPF binding so that bound views can follow changes made off the UI thread.
 * CurrentPath, CurrentItem and, in most paths, UpCommandEnabled are refreshed after each change.
 */
using Core.FileSystem;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using System.Windows.Input;
using Core.ViewModel;

namespace Manager.ViewModel
{
    public class ArchiveBreadcrumbViewModel : ViewModelBase
    {

        /// <summary>
        /// Lock object registered with WPF binding for rootItems, so any code that changes
        /// rootItems from another thread must hold it.
        /// </summary>
        object rootItemsLock = new object();
        ObservableCollection<ArchiveBreadcrumbItemViewModel> rootItems = new ObservableCollection<ArchiveBreadcrumbItemViewModel>();
        /// <summary>
        /// Guards items. Each Add method takes this lock when it clears or adds crumbs, matching
        /// what WPF binding takes when it reads the collection.
        /// </summary>
        object itemsLock = new object();
        ObservableCollection<ArchiveBreadcrumbItemViewModel> items = new ObservableCollection<ArchiveBreadcrumbItemViewModel>();
        /// <summary>
        /// Starts true. OpenItem overwrites it with the result of each add, so a failed add hides
        /// the visuals and shows the error box at the end of OpenItem.
        /// </summary>
        bool showBreadcrumbVisuals = true;

        static readonly Task delayTask = Task.Delay(1);
       

        /// <summary>
        /// EnableCollectionSynchronization makes WPF take these lock objects when it reads the
        /// collections. This lets the Task.Run bodies below add crumbs without cross-thread
        /// collection errors in bound views. It applies only to the collection instances created
        /// here.
        /// </summary>
        public ArchiveBreadcrumbViewModel()
        {
            BindingOperations.EnableCollectionSynchronization(items, itemsLock);
            BindingOperations.EnableCollectionSynchronization(rootItems, rootItemsLock);
        }

        /// <summary>
        /// Chains to the parameterless constructor so the collection synchronization is also set
        /// up. OpenItem, BrowseCommand and MasterListViewModel all go through explorerViewModel, so
        /// this is the constructor to use when those are needed.
        /// </summary>
        public ArchiveBreadcrumbViewModel(ArchiveExplorerPageViewModel explorerViewModel) : this()
        {
            this.explorerViewModel = explorerViewModel;
        }

        RelayCommand backCommand;

        /// <summary>
        /// Created on first access and cached, so bindings always receive the same command
        /// instance.
        /// </summary>
        public ICommand BackCommand
        {
            get
            {
                return backCommand ?? (backCommand = new RelayCommand(vm => {
                    Navigate(NavigationDirection.Back);
                }));
            }
        }

        RelayCommand forwardCommand;

        public ICommand ForwardCommand
        {
            get
            {
                return forwardCommand ?? (forwardCommand = new RelayCommand(vm => {
                    Navigate(NavigationDirection.Forward);
                }));
            }
        }

        RelayCommand upCommand;

        public ICommand UpCommand
        {
            get
            {
                return upCommand ?? (upCommand = new RelayCommand(vm => {
                    Navigate(NavigationDirection.Up);
                }));
            }
        }

        #region Navigation

        private enum NavigationDirection
        {
            Back,
            Forward,
            Up
        }

        private void Navigate(NavigationDirection navigation)
        {
            switch (navigation)
            {
                case NavigationDirection.Back:
                case NavigationDirection.Forward:
                    break;

                // Up opens the crumb before the last one. Example: trail [Repo, A, B] has count 3,
                // so ElementAtOrDefault(1) returns A, and ItemOpenCommand trims B and opens A.
                // With a single crumb, index -1 gives null, so the command is disabled instead.
                case NavigationDirection.Up:
                {
                    int itemsCount = this.items.Count;
                    ArchiveBreadcrumbItemViewModel parentItem = this.items.ElementAtOrDefault(itemsCount - 2);
                    if (parentItem != null)
                    {
                        ItemOpenCommand.Execute(parentItem);
                    }
                    else
                    {
                        UpCommandEnabled = false;
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Starts enabled. OpenItem, AddArchiveRepository(repo) and AddDirectoryItem reset it to
        /// whether the trail holds more than one crumb, that is, whether there is a parent to go up
        /// to.
        /// </summary>
        private bool upCommandEnabled = true;

        public bool UpCommandEnabled
        {
            get
            {
                return upCommandEnabled;
            }
            set
            {
                upCommandEnabled = value;
                OnPropertyChanged("UpCommandEnabled");
            }
        }

        RelayCommand browseCommand;
        public ICommand BrowseCommand
        {
            get
            {
                // Treats the parameter as a path string. A blank or non-string parameter is
                // ignored. Otherwise the path is passed to the master list's selection change, and
                // the trail is left untouched.
                return browseCommand ?? (browseCommand = new RelayCommand(vm =>
                {
                    var path = vm as string;
                    if (!string.IsNullOrWhiteSpace(path))
                    {
                        MasterListViewModel.ExecuteItemSelectChange(path);
                    }
                }));
            }
        }

        /// <summary>
        /// Path of the location most recently added to the trail. EnableBreadcrumbCommand resets it
        /// to the last crumb's AbsolutePath.
        /// </summary>
        string currentPath;

        public string CurrentPath
        {
            get
            {
                return currentPath;
            }
            set
            {
                currentPath = value;
                OnPropertyChanged("CurrentPath");
            }
        }


        public ObservableCollection<ArchiveBreadcrumbItemViewModel> RootItems
        {
            get
            {
                return rootItems;
            }
            set
            {
                rootItems = value;
                OnPropertyChanged("RootItems");
            }
        }

        public ObservableCollection<ArchiveBreadcrumbItemViewModel> Items
        {
            get
            {
                return items;
            }
            set
            {
                items = value;
                OnPropertyChanged("Items");
            }
        }

        ArchiveBreadcrumbItemViewModel currentItem;

        public ArchiveBreadcrumbItemViewModel CurrentItem
        {
            get
            {
                return currentItem;
            }
            set
            {
                currentItem = value;
                OnPropertyChanged("CurrentItem");
            }
        }

        BitmapSource rootItemIcon;
        public BitmapSource RootItemIcon
        {
            get
            {
                return rootItemIcon;
            }
            set
            {
                rootItemIcon = value;
                OnPropertyChanged("RootItemIcon");
            }
        }

        public bool ShowBreadcrumbVisuals
        {
            get
            {
                return showBreadcrumbVisuals;
            }
            set
            {
                // Raises PropertyChanged only when the value actually changes, so repeated
                // successful opens do not re-notify the view.
                if (showBreadcrumbVisuals != value)
                {
                    showBreadcrumbVisuals = value;
                    OnPropertyChanged("ShowBreadcrumbVisuals");
                }
            }
        }

        ArchiveExplorerPageViewModel explorerViewModel;
        public ArchiveExplorerPageViewModel ExplorerViewModel
        {
            get
            {
                return explorerViewModel;
            }
        }

        /// <summary>
        /// Shortcut to the explorer page's master list. It reads explorerViewModel on each access.
        /// </summary>
        public ArchiveListViewModel MasterListViewModel
        {
            get
            {
                return explorerViewModel.MasterListViewModel;
            }
        }

        #endregion Navigation

        #region FEN Breadcrumb Commands
        RelayCommand itemOpenCommand;

        public ICommand ItemOpenCommand
        {
            get
            {
                return itemOpenCommand ?? (itemOpenCommand = new RelayCommand(OpenItem));
            }
        }

        /// <summary>
        /// Accepts three parameter kinds. A path string resets the trail to that folder. A crumb
        /// already in the trail trims the trail back to it. A list item either adds a repository
        /// crumb or appends a folder crumb. Any other parameter is logged and ignored. Only the
        /// string and crumb branches call the master list's open command; the list-item branch only
        /// updates the trail.
        /// </summary>
        async void OpenItem(object obj)
        {
            if (obj is string)
            {
                // AddItem clears and rebuilds the trail before the master list opens the same
                // path, so the crumb exists when the list shows the folder.
                ShowBreadcrumbVisuals = await AddItem(obj as string);
                explorerViewModel.MasterListViewModel.ItemOpenCommand.Execute(obj);
            }
            else if (obj is ArchiveBreadcrumbItemViewModel)
            {
                ArchiveBreadcrumbItemViewModel item = obj as ArchiveBreadcrumbItemViewModel;
                // The loop removes trailing crumbs until the last one equals the clicked crumb.
                // Example: trail [Repo, A, B, C] with A clicked removes C, then B, and leaves
                // [Repo, A]. A crumb that is not in the trail empties the whole trail, because
                // LastOrDefault eventually returns null.
                ArchiveBreadcrumbItemViewModel lastItem = this.items.LastOrDefault();

                //While last item is not equal to this breadcrumb item, remove last item from the collection. Loop untils its equal.
                while (lastItem != null && !item.Equals(lastItem))
                {
                    this.items.Remove(lastItem);
                    lastItem = this.items.LastOrDefault();
                }
                // ShowBreadcrumbVisuals is not assigned in this branch, so it keeps its previous
                // value.
                explorerViewModel.MasterListViewModel.ItemOpenCommand.Execute(item);
            }
            else if (obj is ArchiveListViewItemModel)
            {
                ArchiveListViewItemModel item = obj as ArchiveListViewItemModel;
                // The string overload of AddArchiveRepository appends a repository crumb without
                // clearing the existing trail.
                if (item.ItemType == ArchiveListViewItemType.ArchiveRepository)
                {
                    ShowBreadcrumbVisuals = await AddArchiveRepository(item.Name);
                }
                else
                {
                    // Returns false when the item's file system object is not a directory. In that
                    // case the trail is unchanged, the visuals are hidden and the error box below
                    // is shown.
                    ShowBreadcrumbVisuals = await AddItem(item.FileSystemObject, item.ArchiveWeb, item.ArchiveList, item.ArchiveTeam, item.ArchiveChannel, item.Name);
                }
                
            }
            else
            {
                // Logs with an empty Guid and returns before UpCommandEnabled is recomputed, so
                // the Up state stays as it was.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveBreadcrumbViewModel), nameof(ItemOpenCommand), "Parameter is not in the expected format");
                return;
            }

            // Up is allowed only when a parent crumb exists. The message box appears only when the
            // add in this call returned false.
            UpCommandEnabled = this.items.Count > 1;
            if (!ShowBreadcrumbVisuals) MessageBox.Show("Invalid object", "Error",
                       System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
        }

        RelayCommand enableBreadcrumbCommand;

        public ICommand EnableBreadcrumbCommand
        {
            get
            {
                // Makes the breadcrumb visible again and syncs CurrentPath with the last crumb.
                // CurrentPath becomes null when the trail is empty.
                return enableBreadcrumbCommand ?? (enableBreadcrumbCommand = new RelayCommand(
                    obj => {
                        ShowBreadcrumbVisuals = true;
                        CurrentPath = this.Items.LastOrDefault()?.AbsolutePath;
                    }
                    ));
            }
        }

        RelayCommand reloadCommand;

        public ICommand ReloadCommand
        {
            get
            {
                // Reopens the last crumb through ItemOpenCommand. Because that crumb is already
                // last, the trimming loop removes nothing and only the master list reloads. An
                // empty trail does nothing.
                return reloadCommand ?? (reloadCommand = new RelayCommand(obj => {
                    ArchiveBreadcrumbItemViewModel item = this.items.LastOrDefault();
                    if (item != null)
                    {
                        ItemOpenCommand.Execute(item);
                    }

                }
                ));
            }
        }

        #endregion FEN Breadcrumb Commands

        /// <summary>
        /// Clears the trail synchronously on the calling thread, then checks for a directory and
        /// adds the crumb on the thread pool. When the path is not a directory the result is false
        /// and the trail stays empty.
        /// </summary>
        internal async Task<bool> AddItem(string path, string displayName = "")
        {
            lock (itemsLock)
            {
                items.Clear();
            }

            return await Task.Run(() => { return AddDirectoryItem(path, displayName); });
        }

        internal async Task<bool> AddCommonArchiveRepositoryItem()
        {
            lock (itemsLock)
            {
                items.Clear();
            }


            // Replaces the trail with a single crumb for the product's common archive folder. The
            // result is true unless building the directory cache throws.
            return await Task.Run(() => {
                CurrentPath = Core.Product.CommonArchiveRepositoryFolderPath;
                FileSystemInfoCache fileSystemObject = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal)
                                                    .CreateDirectoryCache(Core.Product.CommonArchiveRepositoryFolderPath);
                ArchiveBreadcrumbItemViewModel breadcrumbItem =
                            new ArchiveBreadcrumbItemViewModel(this, fileSystemObject)
                            {
                                Name = fileSystemObject.Name,
                                AbsolutePath = fileSystemObject.FullName,
                                ItemCategory = ItemCategory.CommonArchiveFolderPath,
                                ArchiveItemCategory = ArchiveItemCategory.CommonArchiveFolderPath
                            };

                lock (itemsLock)
                {
                    items.Add(breadcrumbItem);
                }
                CurrentItem = this.items.LastOrDefault();
                return true;
            });
        }

        internal async Task<bool> AddArchiveRepository(Core.Archive.ArchiveRepository repo)
        {
            lock (itemsLock)
            {
                items.Clear();
            }

            // Replaces the trail with one crumb for the given repository, so UpCommandEnabled ends
            // up false because the count is 1.
            return await Task.Run(() => {
                CurrentPath = repo.RepoFolderPath;
                ArchiveBreadcrumbItemViewModel breadcrumbItem =
                            new ArchiveBreadcrumbItemViewModel(this, repo.RepoFolder)
                            {
                                Name = repo.Name,
                                AbsolutePath = repo.RepoFolderPath,
                                ItemCategory = ItemCategory.ArchiveRepository,
                                ArchiveItemCategory = ArchiveItemCategory.ArchiveRepository
                            };
                lock (itemsLock)
                {
                    items.Add(breadcrumbItem);
                }
                UpCommandEnabled = this.items.Count > 1;
                CurrentItem = this.items.LastOrDefault();
                return true;
            });
        }

        /// <summary>
        /// Adds parent archive repository breadcrumb navigation
        /// </summary>
        /// <param name="repoName"></param>
        internal async Task<bool> AddArchiveRepository(string repoName)
        {
            // Unlike the overload that takes a repository object, this one does not clear the
            // trail. It builds a repository from its name and appends a crumb named after the
            // repository folder, with that folder's full path.
            return await Task.Run(() => {
                Core.Archive.ArchiveRepository archiveRepository = new Core.Archive.ArchiveRepository(repoName);
                CurrentPath = archiveRepository.RepoFolderPath;
                ArchiveBreadcrumbItemViewModel breadcrumbItem =
                            new ArchiveBreadcrumbItemViewModel(this, archiveRepository.RepoFolder)
                            {
                                Name = archiveRepository.RepoFolder.Name,
                                AbsolutePath = archiveRepository.RepoFolder.FullName,
                                ItemCategory = ItemCategory.ArchiveRepository,
                                ArchiveItemCategory = ArchiveItemCategory.ArchiveRepository
                            };
                lock (itemsLock)
                {
                    items.Add(breadcrumbItem);
                }
                CurrentItem = this.items.LastOrDefault();
                return true;
            });
        }

        /// <summary>
        /// Adds a breadcrumb navigation item for the given folder.
        /// </summary>
        internal async Task<bool> AddItem(FileSystemInfoCache associatedFileSystemObject, Core.Archive.ArchiveWebCache archiveWeb,
            Core.Archive.ArchiveListCache archiveList, Core.Archive.Teams.ArchiveTeamCache archiveTeam, Core.Archive.Teams.ArchiveChannelCache archiveChennel, string displayName = "")
        {
            // Appends to the existing trail rather than replacing it, and accepts only
            // directories. A non-directory returns false and leaves the trail and CurrentPath
            // unchanged. A blank displayName falls back to the folder name. UpCommandEnabled is
            // not set here; OpenItem recomputes it afterward.
            return await Task.Run(() =>
           {
               if (associatedFileSystemObject.IsDirectory)
               {
                   CurrentPath = associatedFileSystemObject.FullName;
                   var breadCrumbItem = new ArchiveBreadcrumbItemViewModel(
                        this,
                        associatedFileSystemObject,
                        archiveWeb, archiveList, archiveTeam, archiveChennel)
                   {
                       Name = String.IsNullOrWhiteSpace(displayName) ? associatedFileSystemObject.Name : displayName,
                       AbsolutePath = associatedFileSystemObject.FullName
                   };

                   lock (itemsLock)
                   {
                       items.Add(breadCrumbItem);
                   }
                   CurrentItem = this.items.LastOrDefault();

                   return true;
               }
               return false;
           });
        }

        /// <summary>
        /// Runs inside Task.Run from AddItem(string), after the trail has been cleared. It uses a
        /// regular-folder traversor both to check the path and to build the directory cache.
        /// </summary>
        bool AddDirectoryItem(string path, string displayName = "")
        {
            FileSystemTraversor fileSystemTraversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
            if (fileSystemTraversor.IsDirectory(path))
            {
                CurrentPath = path;
                FileSystemInfoCache fileSystemObject = fileSystemTraversor.CreateDirectoryCache(path);
                // AbsolutePath is the path string exactly as passed in, not the cache's FullName,
                // so callers that compare paths see the caller's spelling.
                StringBuilder pathBuilder = new StringBuilder(path);

                if (string.IsNullOrWhiteSpace(displayName))
                {
                    displayName = fileSystemObject.Name;
                }
                lock (itemsLock)
                {
                    items.Add(new ArchiveBreadcrumbItemViewModel(this, fileSystemObject)
                    {
                        Name = displayName,
                        AbsolutePath = pathBuilder.ToString()
                    }); ;
                }
                // With the trail cleared by AddItem(string), this leaves one crumb, so Up is
                // disabled. Example: AddItem for an archive folder named Team gives trail [Team]
                // and UpCommandEnabled false.
                UpCommandEnabled = this.items.Count > 1;
                CurrentItem = this.items.LastOrDefault();
                return true;
            }

            // A path that is not a directory adds nothing and leaves CurrentPath unchanged.
            return false;
        }
    }
}
