/*
 * Runs a restore job that copies archived content back into SharePoint targets and reports
 * progress while it works. ExecuteAsync first takes a file lock and loads the license statistics.
 * It then loads the settings and computes archive statistics for every restore item. After that it
 * connects to each item's target and hands the item to RestoreClient. A dispatcher timer refreshes
 * the elapsed time and the view-model counters every second. The nested StatisticsSaver copies the
 * same counters into jobStats and saves them, first after 30 seconds and then every 10 seconds.
 */
using ContentTypeRestore;
using Diagnostics2;
using Core.ViewModel;
using Core.Native;
using Core.Restore.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Threading.Tasks.Dataflow;
using System.Windows;
using System.Windows.Threading;
using TaskScheduler = PelveraTaskScheduler.ScheduleTaskSettings;
using CredentialProvider = Core.Utilities.CredentialProvider;
using Core.Utilities;
using Pelvera.SharePoint.Core;

namespace Core.Restore
{
	public class RestoreHandler : IJob, IDisposable
	{
		public RestoreHandler(RestoreSummaryPageViewModel viewModel)
		{
			// Kept in UTC because OnTimerTick subtracts it from DateTime.UtcNow. jobStats receives
			// a local-time string of the same instant.
			this.startTime = DateTime.UtcNow;
			this._viewModel = viewModel;
			this.statisticsCollector = new ArchiveSourceStatistics(this);
			this.restoreStats = new RestoreStatistics();
			this.jobStats = new RestoreJobStatistics();
			this.jobStats.StartTime = this.startTime.ToLocalTime().ToString();
			// The saver's timer starts disabled and only begins firing when ExecuteAsync calls
			// Start.
			this.statisticsService = new RestoreHandler.StatisticsSaver(this);
			this.cancelSource = new CancellationTokenSource();
			this.licenseManager = new ProductStatisticsManager();
			this.MigrationLogWriter = new RestoreLogWriterService(this);
			// Ticks every second at Render priority on the application dispatcher, so
			// Application.Current must exist when the handler is built. The finally block of
			// ExecuteAsync stops it.
			this.elapsedTimer = new DispatcherTimer(new TimeSpan(0, 0, 1), DispatcherPriority.Render, new EventHandler(this.OnTimerTick), Application.Current.Dispatcher);
			RestoreWorkspace restoreWorkspace = new RestoreWorkspace(Product.RestoreSettings);
			this.lockFilePath = restoreWorkspace.RestoreDetailsLockFilePath;
			// A second lock file in the timestamp folder, alongside the main lock path from the
			// workspace.
			this.lockFilePath2 = System.IO.Path.Combine(Product.RestoreTimestampFolder, "Detail~1.lock");
		}

		public async Task ExecuteAsync()
		{
			try
			{
				// If the lock or the license statistics cannot be obtained, the run ends after
				// logging, and the finally block still runs.
				if (!this.CreateLockFile())
				{
					ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreHandler", "ExecuteAsync", new string[]
					{
						"Unable to create lock file. Hence, the restore process is terminated."
					});
				}
				else if (!this.licenseManager.LoadStatistics())
				{
					ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreHandler", "ExecuteAsync", new string[]
					{
						"Unable to load eval restrictor component"
					});
				}
				else
				{
					// Periodic saving starts before the settings load, so early saves show zero
					// progress.
					this.statisticsService.Start();
					string projectName = Product.ArchiveName;
					string path = System.IO.Path.Combine(Product.CommonUserDataFolderPath, "Restore", "Settings");
					this.settings = await RestoreSettings.LoadProjectAsync(path);
					string path2 = System.IO.Path.Combine(path, "Detail.xml");
					if (System.IO.File.Exists(path2))
					{
						// When a Detail.xml exists in the settings folder, a copy is placed in the
						// timestamp folder.
						FileSystemHelper.CopyFile(path2, System.IO.Path.Combine(Product.RestoreTimestampFolder, "Detail.xml"));
					}
					this._allTargetLists = new ConcurrentDictionary<Guid, SPListCache>();
					// Archive statistics for all items are gathered before any item is restored,
					// so the totals are known up front.
					await this.WriteSharePointEnvironmentLog(this.claimsContext, this.settings.RestoreItems, CancellationToken.None);
					// If the log file cannot be prepared, nothing is restored, and the final
					// statistics save below is also skipped.
					if (this.Prepare())
					{
						foreach (RestoreItem restoreItem in this.settings.RestoreItems)
						{
							try
							{
								// Checked again before each item, so a cancel or an exhausted
								// license stops work at item boundaries.
								if (this.CanProceed && this.HaveLicensedUnits)
								{
									this.restoreStats.StatusMessage = "Connecting to SharePoint ...";
									// Cookies are cleared for each item so that a container from
									// the previous target is not reused for this one.
									this.cookies = null;
									this.authMode = restoreItem.Target.Profile.AuthenticationMode;
									// Claims with the scheduled task present passes
									// Environment.UserInteractive. Otherwise IsConsoleSession
									// decides, which queries the task scheduler again.
									if (restoreItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.Claims && RestoreHandler.IsScheduleRun)
									{
										this.cookies = await SPClaimsContext.GetCookiesAsync(restoreItem.Target.Url, Environment.UserInteractive);
									}
									else if (restoreItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.Claims)
									{
										this.cookies = await SPClaimsContext.GetCookiesAsync(restoreItem.Target.Url, RestoreHandler.IsConsoleSession());
									}
									else if (restoreItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.WebLogin)
									{
										// WebLogin builds a container holding the single cookie
										// obtained with the profile's stored credentials.
										this.credentials = CredentialProvider.GetCredentials(restoreItem.Target.Profile.Name);
										Cookie cookie = SPClaimsContext.GetCookie(restoreItem.Target.Url, restoreItem.Target.Profile.AuthenticationMode, this.credentials);
										this.cookies = new CookieContainer();
										this.cookies.Add(cookie);
									}
									else if (restoreItem.Target.Profile.AuthenticationMode == SPAuthenticationMode.CloudIdentity)
									{
										this.credentials = CredentialProvider.GetCredentials(restoreItem.Target.Profile.Name);
										// The cast requires the stored credentials to be a
										// NetworkCredential. Any other type throws here, and the
										// per-item catch logs it.
										NetworkCredential networkCredential = (NetworkCredential)this.credentials;
										MsOnlineClaimsHelper msOnlineClaimsHelper = new MsOnlineClaimsHelper(restoreItem.Target.Url, networkCredential.UserName, networkCredential.Password);
										this.cookies = msOnlineClaimsHelper.CookieContainer;
										if (!string.IsNullOrEmpty(networkCredential.UserName))
										{
											ErrorLogger.GetInstance().WriteLine(Guid.Empty, "Commence", "CloudIdentity", new string[]
											{
												networkCredential.UserName
											});
										}
									}
									else
									{
										this.credentials = CredentialProvider.GetCredentials(restoreItem.Target.Profile.Name);
										NetworkCredential networkCredential3 = (NetworkCredential)this.credentials;
										if (!string.IsNullOrEmpty(networkCredential3.UserName))
										{
											ErrorLogger.GetInstance().WriteLine(Guid.Empty, "Commence", "Windows", new string[]
											{
												networkCredential3.UserName
											});
										}
									}
									// When cookies are present they take precedence over
									// credentials for creating the context.
									if (this.cookies != null || this.credentials != null)
									{
										this.claimsContext = null;
										if (this.cookies != null)
										{
											this.claimsContext = await SPClaimsContext.CreateContextAsync(restoreItem.Target.Url, this.authMode, this.cookies);
										}
										else
										{
											this.claimsContext = await SPClaimsContext.CreateContextAsync(restoreItem.Target.Url, this.authMode, this.credentials);
										}
										// A user without site collection admin rights gets a
										// warning, and the item is skipped.
										if (!this.claimsContext.IsSiteAdmin)
										{
											ErrorLogger.GetInstance().WriteWarning(Guid.Empty, "RestoreHandler", "ExecuteAsync", new string[]
											{
												"The specified user is not a site collection administrator"
											});
											this.restoreStats.StatusMessage = "The specified user is not a site collection administrator.";
											((ClaimsContext)this.claimsContext).Dispose();
											continue;
										}
										this.restoreStats.StatusMessage = "Sharepoint Connected Successfully ...";
										// ConfigureAwait(false) means the rest of the loop may
										// continue off the UI thread.
										await new RestoreClient(this, this.claimsContext).RunRestoreAsync(restoreItem).ConfigureAwait(false);
									}
								}
							}
							catch (Exception ex)
							{
								// A failure in one item is logged as a warning with its source
								// path, target URL and message, and the loop goes on.
								ErrorLogger.GetInstance().WriteWarning(Guid.Empty, "RestoreHandler", "ExecuteAsync", new string[]
								{
									restoreItem.Source.AbsolutePath,
									restoreItem.Target.Url,
									ex.Message
								});
							}
							// Stops after the current item once a cancel is requested, errorCount
							// is non-zero or the licensed units run out.
							if (!this.CanProceed || !this.HaveLicensedUnits)
							{
								break;
							}
						}
						// The periodic timer is stopped first. One last save is then queued and
						// awaited so the final counters and end time are written.
						this.statisticsService.Shutdown();
						this.jobStats.EndTime = DateTime.Now.ToString();
						// Takes the elapsed string last formatted by OnTimerTick, which can lag
						// the real end by up to one tick.
						this.jobStats.ElapsedTime = this._viewModel.ElapsedTime;
						await this.statisticsService.ExecuteAsync(0L);
						await this.statisticsService.WhenAllCompleted();
					}
				}
			}
			catch (Exception ex2)
			{
				ErrorLogger.GetInstance().WriteWarning(Guid.Empty, "RestoreHandler", "ExecuteAsync", new string[]
				{
					ex2.Message
				});
			}
			finally
			{
				// Runs on every path, including early exits, so the lock files are released and
				// the UI timer stops.
				this.CloseLockFile();
				this.elapsedTimer.Stop();
			}
		}

		/// <summary>
		/// Returns true only when the main lock opens exclusively. The second lock is taken on a
		/// best-effort basis, and failing to open it does not fail the call. Each lock holds the
		/// product name and the current UTC time on two lines.
		/// </summary>
		private bool CreateLockFile()
		{
			try
			{
				this.lockFile = new ExclusiveLockFile(this.lockFilePath);
				if (this.lockFile.OpenExclusive())
				{
					this.lockFile.WriteText(string.Format("{0}\n{1}", Product.Name, DateTime.UtcNow));
					this.lockFile2 = new ExclusiveLockFile(this.lockFilePath2);
					if (this.lockFile2.OpenExclusive())
					{
						this.lockFile2.WriteText(string.Format("{0}\n{1}", Product.Name, DateTime.UtcNow));
					}
					return true;
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance()?.WriteError(Guid.Empty, "RestoreHandler", "CreateLockFile", new string[]
				{
					this.lockFilePath,
					ex.Message
				});
			}
			return false;
		}

		/// <summary>
		/// Disposes both locks and deletes both files in order. The first exception skips the
		/// remaining steps and is logged with the main lock path.
		/// </summary>
		private void CloseLockFile()
		{
			try
			{
				this.lockFile.Dispose();
				this.lockFile2.Dispose();
				File.Delete(this.lockFilePath);
				File.Delete(this.lockFilePath2);
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance()?.WriteError(Guid.Empty, "RestoreHandler", "CloseLockFile", new string[]
				{
					this.lockFilePath,
					ex.Message
				});
			}
		}

		/// <summary>
		/// Computes the statistics one item at a time, awaiting each calculation before building
		/// the next request.
		/// </summary>
		private async Task WriteSharePointEnvironmentLog(SPClaimsContext context, List<RestoreItem> restoreItem, CancellationToken canelToken)
		{
			foreach (RestoreItem item in restoreItem)
			{
				RestoreStatisticsRequest request = RestoreStatisticsRequest.Create(context, item);
				await this.statisticsCollector.CalculateAsync(request);
			}
		}

		/// <summary>
		/// Copies the totals from the statistics collector and the progress from restoreStats into
		/// the view model. Because the dispatcher timer calls it, it runs on the UI thread.
		/// </summary>
		private void UpdateJobStats()
		{
			try
			{
				this._viewModel.TotalSitesCount = this.statisticsCollector.TotalSites;
				this._viewModel.TotalLibraryItemsCount = this.statisticsCollector.TotalLibraryItemsCount;
				this._viewModel.TotalListItemsCount = this.statisticsCollector.TotalListItemsCount;
				this._viewModel.TotalLibrariesCount = this.statisticsCollector.TotalLibraries;
				this._viewModel.TotalFilesCountForLibrary = this.statisticsCollector.TotalLibraryFiles;
				this._viewModel.TotalFoldersCountForLibrary = this.statisticsCollector.TotalLibraryFolders;
				this._viewModel.TotalFoldersCountForList = this.statisticsCollector.TotalListFolders;
				this._viewModel.TotalListsCount = this.statisticsCollector.TotalLists;
				this._viewModel.TotalSize = this.statisticsCollector.TotalSize;
				this._viewModel.TotalLibraryFileVersions = this.statisticsCollector.TotalLibraryFileVersions;
				this._viewModel.TotalAttachmentFilesCount = this.statisticsCollector.TotalListItemAttachmentFiles;
				this._viewModel.StatusText = this.restoreStats.StatusText;
				this._viewModel.TotalSitesRestored = this.restoreStats.TotalSitesRestored;
				this._viewModel.TotalLibrariesRestored = this.restoreStats.TotalLibrariesRestored;
				this._viewModel.TotalListsRestored = this.restoreStats.TotalListsRestored;
				this._viewModel.TotalListItemsRestored = this.restoreStats.TotalListItemsRestored;
				this._viewModel.TotalFoldersRestoredForList = this.restoreStats.TotalListFoldersRestored;
				this._viewModel.TotalLibraryItemsRestored = this.restoreStats.TotalLibraryItemsRestored;
				this._viewModel.TotalFoldersRestoredForLibrary = this.restoreStats.TotalLibraryFoldersRestored;
				this._viewModel.TotalFilesRestoredforLibrary = this.restoreStats.TotalLibraryFilesRestored;
				this._viewModel.TotalLibraryFileVersionsRestored = this.restoreStats.TotalLibraryFileVersionsRestored;
				this._viewModel.TotalAttachmentFilesRestored = this.restoreStats.TotalListAttachmentFilesRestored;
				this._viewModel.TotalSizeRestored = this.restoreStats.TotalSizeRestoredInKB;
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreHandler", "UpdateJobStats", new string[]
				{
					ex.Message
				});
			}
		}

		/// <summary>
		/// Formats the elapsed time since startTime. For example, 1 h 2 m 3 s shows as "01:02:03",
		/// and 1 day 2 h 3 m 4 s shows as "01.02:03:04". Exceptions are logged rather than thrown,
		/// so the timer keeps ticking.
		/// </summary>
		private void OnTimerTick(object sender, EventArgs e)
		{
			try
			{
				TimeSpan timeSpan = DateTime.UtcNow - this.startTime;
				if (timeSpan.Days == 0)
				{
					this._viewModel.ElapsedTime = string.Format("{0:00}:{1:00}:{2:00}", timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds);
				}
				else
				{
					this._viewModel.ElapsedTime = string.Format("{0:00}.{1:00}:{2:00}:{3:00}", new object[]
					{
						timeSpan.Days,
						timeSpan.Hours,
						timeSpan.Minutes,
						timeSpan.Seconds
					});
				}
				this.UpdateJobStats();
			}
			catch (Exception ex)
			{
				ErrorLogger.GetInstance().WriteLine(Guid.Empty, "DispatcherTimer", "delegate", new string[]
				{
					ex.Message
				});
			}
		}

		/// <summary>
		/// Queries the task scheduler for the named task on every access. The result is not cached.
		/// </summary>
		private static bool IsScheduleRun
		{
			get
			{
				return new TaskScheduler().IsTaskExists("DockitArchiverRestoreJob");
			}
		}

		/// <summary>
		/// True only for an interactive process when the scheduled task does not exist.
		/// </summary>
		private static bool IsConsoleSession()
		{
			return Environment.UserInteractive && !RestoreHandler.IsScheduleRun;
		}

		/// <summary>
		/// Reports whether the log writer prepared its file. An exception is logged and turns the
		/// result into false.
		/// </summary>
		public bool Prepare()
		{
			bool result = true;
			try
			{
				result = this.MigrationLogWriter.PrepareLogFile();
			}
			catch (Exception ex)
			{
				result = false;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreClient", "Prepare", new string[]
				{
					"Cannot create log writer service",
					ex.Message
				});
			}
			return result;
		}

		/// <summary>
		/// Fills jobStats from the collector and from restoreStats before each save. Warnings are
		/// always written as "0", and the archive state is marked Completed on every call. If
		/// anything throws, both states become faulted.
		/// </summary>
		private void OnUpdateStatistics()
		{
			try
			{
				this.jobStats.Errors = this.restoreStats.TotalErrors;
				this.jobStats.Warnings = "0";
				this.jobStats.ArchiveStatistics.TotalSites = this.statisticsCollector.TotalSites;
				this.jobStats.ArchiveStatistics.TotalLibraryItemsCount = this.statisticsCollector.TotalLibraryItemsCount;
				this.jobStats.ArchiveStatistics.TotalListItemsCount = this.statisticsCollector.TotalListItemsCount;
				this.jobStats.ArchiveStatistics.TotalLibraries = this.statisticsCollector.TotalLibraries;
				this.jobStats.ArchiveStatistics.TotalLists = this.statisticsCollector.TotalLists;
				this.jobStats.ArchiveStatistics.TotalSize = this.statisticsCollector.TotalSize;
				this.jobStats.ArchiveStatistics.TotalListItemAttachmentFiles = this.statisticsCollector.TotalListItemAttachmentFiles;
				this.jobStats.ArchiveStatistics.TotalLibraryFiles = this.statisticsCollector.TotalLibraryFiles;
				this.jobStats.ArchiveStatistics.TotalLibraryFolders = this.statisticsCollector.TotalLibraryFolders;
				this.jobStats.ArchiveStatistics.TotalListFolders = this.statisticsCollector.TotalListFolders;
				this.jobStats.ArchiveStatistics.TotalLibraryFileVersions = this.statisticsCollector.TotalLibraryFileVersions;
				this.jobStats.ArchiveStatistics.TotalFiles = this.statisticsCollector.TotalFiles;
				this.jobStats.ArchiveStatistics.CurrentState = Core.Archive.State.Completed;
				this.jobStats.RestoreStatistics.TotalSitesRestored = this.restoreStats.TotalSitesRestored;
				this.jobStats.RestoreStatistics.TotalLibraryItemsRestored = this.restoreStats.TotalLibraryItemsRestored;
				this.jobStats.RestoreStatistics.TotalListItemsRestored = this.restoreStats.TotalListItemsRestored;
				this.jobStats.RestoreStatistics.TotalLibrariesRestored = this.restoreStats.TotalLibrariesRestored;
				this.jobStats.RestoreStatistics.TotalListsRestored = this.restoreStats.TotalListsRestored;
				this.jobStats.RestoreStatistics.TotalSizeRestoredInKB = this.restoreStats.TotalSizeRestoredInKB;
				this.jobStats.RestoreStatistics.TotalListAttachmentFilesRestored = this.restoreStats.TotalListAttachmentFilesRestored;
				this.jobStats.RestoreStatistics.TotalLibraryFilesRestored = this.restoreStats.TotalLibraryFilesRestored;
				this.jobStats.RestoreStatistics.TotalListFoldersRestored = this.restoreStats.TotalListFoldersRestored;
				this.jobStats.RestoreStatistics.TotalLibraryFileVersionsRestored = this.restoreStats.TotalLibraryFileVersionsRestored;
				this.jobStats.RestoreStatistics.TotalLibraryFoldersRestored = this.restoreStats.TotalLibraryFoldersRestored;
			}
			catch (Exception ex)
			{
				this.jobStats.ArchiveStatistics.CurrentState = Core.Archive.State.faulted;
				this.jobStats.RestoreStatistics.CurrentState = Core.Archive.State.faulted;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "RestoreHandler", "OnUpdateStatistics", new string[]
				{
					ex.Message
				});
			}
		}

		/// <summary>
		/// This class observes the cancel only through CanProceed, which it checks before and after
		/// each item.
		/// </summary>
		public void Cancel()
		{
			this.cancelSource.Cancel();
		}

		public void Dispose()
		{
		}

		internal RestoreLogWriterService LogWriterService
		{
			get
			{
				return this.MigrationLogWriter;
			}
		}

		internal RestoreStatistics RestoreStats
		{
			get
			{
				return this.restoreStats;
			}
		}

		/// <summary>
		/// True while errorCount is zero and no cancel has been requested.
		/// </summary>
		public bool CanProceed
		{
			get
			{
				return 0 == this.errorCount && !this.cancelSource.IsCancellationRequested;
			}
		}

		/// <summary>
		/// Delegates to the license manager loaded at the start of ExecuteAsync.
		/// </summary>
		public bool HaveLicensedUnits
		{
			get
			{
				return this.licenseManager.CanProceed;
			}
		}

		private readonly RestoreSummaryPageViewModel _viewModel;

		internal ArchiveSourceStatistics statisticsCollector;

		private RestoreStatistics restoreStats;

		private readonly RestoreHandler.StatisticsSaver statisticsService;

		internal readonly DispatcherTimer elapsedTimer;

		internal readonly DateTime startTime;

		/// <summary>
		/// Holds the connection for the current item and is replaced item by item, as are cookies,
		/// authMode and credentials.
		/// </summary>
		internal Pelvera.SharePoint.Core.SPClaimsContext claimsContext;

		internal RestoreJobStatistics jobStats;

		/// <summary>
		/// Created afresh for each run, keyed by Guid.
		/// </summary>
		public ConcurrentDictionary<Guid, Pelvera.SharePoint.Core.SPListCache> _allTargetLists;

		internal CookieContainer cookies;

		internal SPAuthenticationMode authMode;

		internal ICredentials credentials;

		internal RestoreSettings settings;

		internal readonly ProductStatisticsManager licenseManager;

		internal readonly CancellationTokenSource cancelSource;

		private readonly RestoreLogWriterService MigrationLogWriter;

		private readonly string lockFilePath;

		private readonly string lockFilePath2;

		private ExclusiveLockFile lockFile;

		private ExclusiveLockFile lockFile2;

		private int errorCount;

		/// <summary>
		/// Runs statistics saves through a buffered block with capacity 1 and a single worker, so
		/// saves never overlap and at most one request waits.
		/// </summary>
		private sealed class StatisticsSaver : BufferedExecutionService<long>
		{
			internal StatisticsSaver(RestoreHandler owner) : base("TimerService", new DataflowBlockOptions(), new ExecutionDataflowBlockOptions
			{
				BoundedCapacity = 1,
				MaxDegreeOfParallelism = 1
			})
			{
				this.handler = owner;
				// Created with both due time and period at -1 (infinite), which leaves the timer
				// disabled until Start is called.
				this.timer = new Timer(async delegate(object state)
				{
					await this.ExecuteAsync(0L);
				}, null, -1, -1);
			}

			public void Start()
			{
				// First save after 30 seconds, then every 10 seconds, with each tick posting one
				// request.
				this.timer.Change(TimeSpan.FromSeconds(30.0), TimeSpan.FromSeconds(10.0));
			}

			/// <summary>
			/// Refreshes jobStats from the live counters, then returns the save task for the block
			/// to await.
			/// </summary>
			protected override Task OnBufferedExecution(long data)
			{
				this.handler.OnUpdateStatistics();
				return this.handler.jobStats.SaveAsync();
			}

			/// <summary>
			/// Disables and disposes the timer and drops the reference, so Start cannot be called
			/// afterwards.
			/// </summary>
			public void Shutdown()
			{
				this.timer.Change(-1, -1);
				this.timer.Dispose();
				this.timer = null;
			}

			private Timer timer;

			private readonly RestoreHandler handler;
		}
	}
}
