/*
 * Builds one display row for a search result by copying values from a FileSystemInfoCache and an
 * archive snap once, in the constructor. The copied values are not refreshed from the cache
 * afterwards. The archive web, list, team and channel properties read the cache on each access
 * instead. Property setters raise change notifications through the ViewModelBase.
 */
using System;
using Core.Extensions;
using Core.FileSystem;
using Core.ViewModel;

namespace Manager.ViewModel
{
	public class SearchListViewItemModel : ViewModelBase
	{
		//
		// Fields
		//

		private SearchListViewModel _masterListViewModel;

		private string _absolutePath;

		private string _containingFolderPath;

		/// <summary>
		/// Holds the folder path shown to users: either the raw containing path or a shortened form
		/// built from the web and list titles.
		/// </summary>
		private string _containingFolderPathReadable;

		private string _imagePath;

		private string _name;

		private string _extension;

		private long _length;

		/// <summary>
		/// Holds the rounded-up size text for files, and is empty for folders.
		/// </summary>
		private string _sizeInKB;

		private ArchiveListViewItemType _itemType;

		private DateTime _archived;

		private string _listItemPath;

		private string _webTitle;

		private string _listTitle;

		private string _snapName;

		private DateTime _snapTime;

		private string _snapDisplayName;

		private string _snapFolderPath;

		private string _repoName;

		private FileSystemInfoCache _fileSystemInfo;

		//
		// Constructors
		//

		public SearchListViewItemModel(SearchListViewModel masterListViewModel, FileSystemInfoCache cache, string repoName, Core.Archive.Models.ArchiveSnap snap)
		{
			_masterListViewModel = masterListViewModel;
			// The cache must be assigned before Name is set, because the Name setter calls
			// _fileSystemInfo.GetTitleValue.
			_fileSystemInfo = cache;

			// Archive entities take their name from the wrapped entity rather than from the cache
			// itself.
			if (cache.IsArchiveEntity)
			{
				this.Name = cache.ArchiveEntity.Name;
			}
			else
			{
				this.Name = cache.Name;
			}

			this._absolutePath = cache.FullName;
			this._listItemPath = cache.FullName;
			this._containingFolderPath = cache.Parent.FullName;
			this._length = cache.Length;
			this._archived = cache.LastWriteTime;
			this._repoName = repoName;
			this._snapName = snap.SnapName;
			this._snapTime = snap.SnapTime;
			this._snapDisplayName = snap.SnapTime.GetLocalDateString();
			this._snapFolderPath = snap.SnapFolderPath;
			this._webTitle = cache.ParentWeb?.Title ?? string.Empty;
			this._listTitle = cache.ContainingList?.Title ?? string.Empty;

			this._containingFolderPathReadable = BuildReadableContainingPath(this._containingFolderPath);

			if (cache.IsDirectory == true)
			{
				this._itemType = ArchiveListViewItemType.Folder;
				this._extension = "File Folder";
				this._sizeInKB = string.Empty;
			}
			else
			{
				this._itemType = ArchiveListViewItemType.File;
				// When the name has no dot, LastIndexOf returns -1, so Substring(0) keeps the
				// whole name. For example, "a.b.docx" gives "DOCX" and "README" gives "README".
				int index = this._name.LastIndexOf('.');
				this._extension = this._name.Substring(index + 1).ToUpper();
				// Rounds up to whole kilobytes, so 0 bytes gives 0 KB and 1025 bytes gives 2 KB.
				// With 1,500,000 bytes, 1464.84 rounds up to 1465, and N0 formats it with the
				// current culture's group separator.
				double num = Math.Ceiling((double)this._length / 1024);
				this._sizeInKB = num.ToString("N0") + " KB";
			}
		}
		//
		// Properties
		//

		public SearchListViewModel MasterListViewModel => _masterListViewModel;

		/// <summary>
		/// These four properties read the cache on each access rather than copying a value.
		/// </summary>
		public Core.Archive.ArchiveWebCache ArchiveWeb => this._fileSystemInfo.ParentWeb;

		public Core.Archive.ArchiveListCache ArchiveList => this._fileSystemInfo.ContainingList;

		public Core.Archive.Teams.ArchiveTeamCache Team => this._fileSystemInfo.ParentTeam;

		public Core.Archive.Teams.ArchiveChannelCache TeamChannel => this._fileSystemInfo.ContainingChannel;

		public string Name
		{
			get => this._name;
			set
			{
				// Stores the value after passing it through GetTitleValue, so reading Name may not
				// return exactly what was assigned.
				_name = _fileSystemInfo.GetTitleValue(value);

				base.NotifyPropertyChanged("Name");
			}
		}

		public string AbsolutePath
		{
			get => this._absolutePath;
			set
			{
				this._absolutePath = value;
				base.NotifyPropertyChanged("AbsolutePath");
			}
		}

		public string ContainingFolderPath
		{
			get => this._containingFolderPath;
			set
			{
				this._containingFolderPath = value;
				base.NotifyPropertyChanged("ContainingFolderPath");
			}
		}

		public string ContainingFolderPathReadable
		{
			get => this._containingFolderPathReadable;
			set
			{
				this._containingFolderPathReadable = value;
				base.NotifyPropertyChanged("ContainingFolderPathReadable");
			}
		}

		public string ImagePath
		{
			get => this._imagePath;
			set
			{
				this._imagePath = value;
				base.NotifyPropertyChanged("ImagePath");
			}
		}

		public string Extension
		{
			get => this._extension;
			set
			{
				this._extension = value;
				base.NotifyPropertyChanged("Extension");
			}
		}

		public long Length
		{
			get => this._length;
			set
			{
				this._length = value;
				base.NotifyPropertyChanged("Length");
			}
		}

		public string SizeInKB
		{
			get => this._sizeInKB;
			set
			{
				this._sizeInKB = value;
				base.NotifyPropertyChanged("SizeInKB");
			}
		}

		public ArchiveListViewItemType ItemType
		{
			get => this._itemType;
			set
			{
				this._itemType = value;
				base.NotifyPropertyChanged("ItemType");
			}
		}

		public DateTime Archived
		{
			get => this._archived;
			set
			{
				this._archived = value;
				base.NotifyPropertyChanged("Archived");
			}
		}

		public string ListItemPath
		{
			get => this._listItemPath;
			set
			{
				this._listItemPath = value;
				base.NotifyPropertyChanged("ListItemPath");
			}
		}

		public string WebTitle
		{
			get => this._webTitle;
			set
			{
				this._webTitle = value;
				base.NotifyPropertyChanged("WebTitle");
			}
		}

		public string ListTitle
		{
			get => this._listTitle;
			set
			{
				this._listTitle = value;
				base.NotifyPropertyChanged("ListTitle");
			}
		}

		public string RepoName
		{
			get => this._repoName;

			set
			{
				this._repoName = value;
				base.NotifyPropertyChanged("RepoName");
			}
		}

		public string SnapName
		{
			get => this._snapName;
			set
			{
				this._snapName = value;
				base.NotifyPropertyChanged("SnapName");
			}
		}

		public DateTime SnapTime
		{
			get => this._snapTime;
			set
			{
				this._snapTime = value;
				base.NotifyPropertyChanged("SnapTime");
			}
		}

		public string SnapDisplayName
		{
			get => this._snapDisplayName;
			set
			{
				this._snapDisplayName = value;
				base.NotifyPropertyChanged("SnapDisplayName");
			}
		}

		public string SnapFolderPath
		{
			get => this._snapFolderPath;
			set
			{
				this._snapFolderPath = value;
			}
		}

		/// <summary>
		/// Exposes the same cache instance that was passed to the constructor.
		/// </summary>
		public FileSystemInfoCache FileSystemObject => this._fileSystemInfo;

		//
		// Methods
		//

		private string BuildReadableContainingPath(string fullPath)
		{
			// Return plain path if web title and list title are not known
			if (string.IsNullOrWhiteSpace(_webTitle))
			{
				// Without a web title there is nothing to show in place of the path, so the raw
				// path is returned.
				return fullPath;
			}

			// Replace the Long File Path up to List Title in the path

			if (!string.IsNullOrWhiteSpace(_listTitle))
			{
				// Returns null when the item has no containing list, and the check below then
				// keeps the raw path.
				string listContentFolderPath = this._fileSystemInfo.ContainingList?.ElementContentFolderPath;

				if (!string.IsNullOrWhiteSpace(listContentFolderPath) &&
					fullPath.StartsWith(listContentFolderPath, StringComparison.InvariantCultureIgnoreCase) &&
					fullPath.StartsWith(listContentFolderPath, StringComparison.InvariantCultureIgnoreCase))
				{
					// The remainder keeps its leading separator. For example, a list content path
					// "C:\A\L1" and a full path "C:\A\L1\Docs\Q1" give "\Docs\Q1", so the result
					// becomes "Web\List\Docs\Q1".
					string aftetListContentPath = fullPath.Substring(listContentFolderPath.Length);
					return _webTitle + "\\" + _listTitle + aftetListContentPath;
				}
			}

			// Reached when there is no list title, or when the path does not begin with the list's
			// content folder, which is compared without regard to case.
			return fullPath;
		}
	}
}
