/*
 * Holds up to ten of a repository's newest snaps as SnapViewModel items, filled by LoadSnapsAsync
 * and refilled by the reload command after the repository reloads.
 */
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows.Input;
using Core.Archive;
using Core.Archive.Models;
using Core.ViewModel;
using System.Linq;
using Manager.Operation;

namespace Manager.ViewModel
{
	public sealed class SnapsViewModel : ActionItemViewModel
	{
		private readonly AsyncOperation loadingOperation;
		private readonly ObservableCollection<SnapViewModel> snaps;
		private readonly ArchiveRepository repo;
		private RelayCommand reloadCommand;

		public SnapsViewModel(ArchiveRepository repo) : base("Recent Snapshots")
		{
			this.repo = repo;
			this.snaps = new ObservableCollection<SnapViewModel>();
			this.loadingOperation = new AsyncOperation();
		}

		public async Task LoadSnapsAsync()
		{
			var snapshots = await this.repo.Snaps;
			this.Snaps.Clear();
			// The if governs the foreach, and with no snaps the list is just left empty. With 25
			// snaps only the 10 with the latest SnapTime are added, newest first, each added
			// before its loading operation is awaited, one after another.
			if (snapshots.Count > 0)
			foreach (ArchiveSnap snap in snapshots.OrderByDescending(a => a.SnapTime).Take(10))
			{
				var snapHandle = new SnapViewModel(snap);
				this.Snaps.Add(snapHandle);

				await this.loadingOperation.ExecuteAsync(snapHandle);
			}
		}

		public ICommand ReloadCommand
		{
			get
			{
				reloadCommand = reloadCommand ??
				new RelayCommand(async obj =>
				{
					this.repo.Reload();
					await this.LoadSnapsAsync();
				});

				return reloadCommand;
			}
		}

		public ArchiveRepository Repo => this.repo;

		public ObservableCollection<SnapViewModel> Snaps => this.snaps;
	}
}
