/*
 * Wraps one archive snap for display. The constructor copies its time, path and lock state,
 * formats local date and time strings, and starts a background load of the snap's log statistics;
 * the result replaces the placeholder StatsText when it finishes. A locked snap starts with the
 * progress bar shown and keeps the placeholder. The two-argument constructor adds a link back to
 * the owning snapshots page, and with the one-argument constructor MasterPageViewModel stays null.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

using Core;
using Core.Archive;
using Core.Archive.Models;
using Core.ViewModel;

namespace Manager.ViewModel
{
	public sealed class SnapViewModel : ActionItemViewModel
	{
		private readonly ArchiveSnap snap;
		private readonly SnapshotsPageViewModel masterPageViewModel;
		private DateTime name;
		private DateTime snapTime;
		public string snapDateString;
		public string snapTimeString;
		public string path;
		private long sizeOnDiskInBytes;
		/// <summary>
		/// -1 is the value selector controls use for no selection.
		/// </summary>
		private int filterSelectedIndex = -1;
		public ObservableCollection<string> _propertyCollection;
		private string statsText;
		private bool isLocked;
		private bool isArchiveLogViewer;
		private bool showProgressBar;

		public SnapViewModel(ArchiveSnap snap) : base("Snaps")
		{
			this.snap = snap;
			this.snapTime = snap.SnapTime;
			this.isLocked = snap.IsLocked();
			this.showProgressBar = this.isLocked;
			this.statsText = "Please wait...";

			var date = snap.SnapTime.ToLocalTime();
			this.snapDateString = date.ToShortDateString();
			this.snapTimeString = date.ToShortTimeString();

			// Name is parsed back from the formatted strings with the current culture, so it keeps
			// only the precision of the short patterns; if parsing fails it stays at the DateTime
			// default.
			DateTime.TryParse(
				this.snapDateString + " " + this.snapTimeString,
				out this.name);
			this.path = snap.SnapFolderPath;
			this._propertyCollection = new ObservableCollection<string>();

			// Not awaited, so construction returns at once; the continuation runs after the load
			// has finished, its await just takes the result, and the setter notifies bindings.
			LoadStatsAsync().ContinueWith(async statsTask => this.StatsText = await statsTask);
		}

		public SnapViewModel(SnapshotsPageViewModel masterPageViewModel, ArchiveSnap snap) : this(snap)
		{
			this.masterPageViewModel = masterPageViewModel;
		}

		public DateTime SnapTime => this.snapTime;
		public DateTime Name => this.name;
		public string SnapDateString => this.snapDateString;
		public string SnapTimeString => this.snapTimeString;
		public string Path => this.path;
		public ArchiveSnap Snap => this.snap;
		public SnapshotsPageViewModel MasterPageViewModel => this.masterPageViewModel;

		public long SizeOnDisk
		{
			get
			{
				return this.sizeOnDiskInBytes;
			}
			set
			{
				this.sizeOnDiskInBytes = value;
				OnPropertyChanged(nameof(SizeOnDisk));
			}
		}

		public int FilterSelectedIndex
		{
			get
			{
				return this.filterSelectedIndex;
			}
			set
			{
				this.filterSelectedIndex = value;
				OnPropertyChanged(nameof(FilterSelectedIndex));
			}
		}

		public ObservableCollection<string> PropertyCollection
		{
			get { return this._propertyCollection; }
			set
			{
				this._propertyCollection = value;
				OnPropertyChanged(nameof(PropertyCollection));
			}
		}

		public string StatsText
		{
			get => this.statsText;
			set
			{
				this.statsText = value;
				OnPropertyChanged(nameof(StatsText));
			}
		}

		public bool IsLocked
		{
			get => this.isLocked;
			set
			{
				this.isLocked = value;
				OnPropertyChanged(nameof(IsLocked));
			}
		}

		public bool IsArchiveLogViewer
		{
			get => this.isArchiveLogViewer;
			set
			{
				this.isArchiveLogViewer = value;
				OnPropertyChanged(nameof(IsArchiveLogViewer));
			}
		}

		public bool ShowProgressBar
		{
			get => this.showProgressBar;
			set
			{
				this.showProgressBar = value;
				OnPropertyChanged(nameof(ShowProgressBar));
			}
		}
		/// <summary>
		/// Runs on the thread pool. Exceptions are caught inside, so the task yields a string
		/// instead of faulting: the placeholder for a locked snap, the formatted counts, or an
		/// empty string after logging.
		/// </summary>
		private Task<string> LoadStatsAsync() => Task.Run(async () =>
		{
			string statsText;
			try
			{
				if (this.isLocked)
				{
					statsText = "Please wait...";
				}
				else
				{
					var result = await ArchiveJobStatistics.LoadProjectAsync(this.Snap.SnapLogsFolderPath);

					// Libraries and lists are summed as Lists and their items as Items: 3 sites, 2
					// libraries, 5 lists, 100 library items and 20 list items give 3 Webs, 7
					// Lists, 120 Items, then the error and warning counts.
					statsText = string.Format(
						"{0} Webs, {1} Lists, {2} Items, {3} Errors, {4} Warnings",
						result.ArchiveStatistics.TotalSitesExported,
						result.ArchiveStatistics.TotalLibrariesExported + result.ArchiveStatistics.TotalListsExported,
						result.ArchiveStatistics.TotalLibraryItemsExported + result.ArchiveStatistics.TotalListItemsExported,
						result.Errors,
						result.Warnings);
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetLogger().WriteError(System.Guid.Empty, "SnapViewModel", "LoadStatsAsync", ex.Message);
				statsText = string.Empty;
			}
			return statsText;
		});

	}
}
