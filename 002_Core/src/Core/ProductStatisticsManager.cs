/*
 * Tracks byte, file and folder usage against the licensed allowance and persists it to a state
 * file in the common application data folder. A system-wide named semaphore guards reading and
 * writing the file, so separate processes do not touch it at once. Callers create an instance,
 * call `LoadStatistics`, adjust the counters, then `SaveStatistics`, and dispose the instance.
 * Counters are updated with `Interlocked`, so several threads can share one loaded instance.
 */
using Core.Utilities;
using Diagnostics2;
using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;

namespace Core
{
	public class ProductStatisticsManager : IDisposable
	{

		/// <summary>
		/// Named semaphore with a count of one, shared across processes by name, used as a lock
		/// around file access.
		/// </summary>
		readonly Semaphore semaphore;
		readonly string semaphorename;
		private ProductStatistics current;
		static readonly string filePath;
		/// <summary>
		/// Kept in memory between load and save; the counters in `current` are not updated after
		/// loading.
		/// </summary>
		long totalBytesAllowed = 0L;
		long totalBytesConsumed = 0L;

		internal long TotalFiles = 0L;
		internal long TotalFolders = 0L;
		internal long TotalBytes = 0L;
		/// <summary>
		/// When true, `CanProceed` ignores the byte counts and `totalBytesAllowed` is kept at 0.
		/// </summary>
		volatile bool unlimitedBytesAllowed = false;


		static ProductStatisticsManager()
		{
			// Fixed as soon as the type is first used, from the folder path `Product` reports
			// then; a later folder change does not move it.
			filePath = Path.Combine(Product.CommonApplicationDataFolderPath, "Archiver.state");
		}

		/// <summary>
		/// Each instance opens (or creates) the same named semaphore. The access rule gives full
		/// control to everyone, so processes running under other accounts can open it too.
		/// </summary>
		internal ProductStatisticsManager()
		{
			current = new ProductStatistics();
			var isCreatedNew = false;
			var semaphoreSecurity = new SemaphoreSecurity();
			semaphoreSecurity.SetAccessRule(
				new SemaphoreAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), SemaphoreRights.FullControl, AccessControlType.Allow)
			);
			semaphorename = "Dockitarchiver";
			// Initial and maximum count are both 1, so only one holder at a time across all
			// processes.
			semaphore = new Semaphore(1, 1, semaphorename, out isCreatedNew, semaphoreSecurity);
			System.Threading.Tasks.Task.Factory.StartNew(() => {
				ErrorLogger.Instance().WriteLine(Guid.Empty, nameof(ProductStatisticsManager), "Constructor", isCreatedNew ? "Gateway is created afresh" : "Gateway already exists");
			});
		}


		internal DateTime InstalledDate = DateTime.Now;





		/// <summary>
		/// Reads the state file under the semaphore, or takes defaults when it is absent, and
		/// copies its values into the in-memory counters. It returns false and logs if
		/// deserialization or anything else throws.
		/// </summary>
		internal bool LoadStatistics()
		{
			bool result = true;
			try
			{
				semaphore.WaitOne();
				current = null;
				if (File.Exists(filePath))
				{
					current = XmlSerializationManager<ProductStatistics>.DeserializeSecured(filePath);
				}
				else {
					current = new ProductStatistics();
				}
				unlimitedBytesAllowed = current.UnlimitedUnitsEnabled;
				TotalFiles = current.TotalFiles;
				TotalFolders = current.TotalFolders;
				TotalBytes = current.TotalBytes;
				InstalledDate = current.InstalledDate;
				// In unlimited mode the allowance is forced to 0 whatever the file holds; consumed
				// bytes are loaded either way.
				if (unlimitedBytesAllowed)
				{
					totalBytesAllowed = 0;
					totalBytesConsumed = current.TotalBytesConsumed;
				}
				else
				{
					totalBytesAllowed = current.TotalBytesAllowed;
					totalBytesConsumed = current.TotalBytesConsumed;
				}

			}
			catch (Exception ex)
			{
				result = false;
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductStatisticsManager), "Load", ex.Message);
			}
			finally
			{
				semaphore.Release();
			}
			return result;
		}

		/// <summary>
		/// Builds a fresh record from the in-memory counters, so whatever the loaded `current` held
		/// is not written back. The file is written while holding the semaphore.
		/// </summary>
		internal bool SaveStatistics()
		{
			bool result = true;
			try
			{
				var stat = new ProductStatistics();
				stat.UnlimitedUnitsEnabled = this.unlimitedBytesAllowed;
				stat.TotalBytesAllowed = this.totalBytesAllowed;
				stat.TotalBytesConsumed = this.totalBytesConsumed;
				stat.TotalFiles = this.TotalFiles;
				stat.TotalFolders = this.TotalFolders;
				stat.TotalBytes = this.TotalBytes;
				stat.InstalledDate = this.InstalledDate;
				semaphore.WaitOne();
				XmlSerializationManager<ProductStatistics>.SerializeSecured(stat, filePath);
			}
			catch (Exception ex)
			{
				result = false;
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductStatisticsManager), "Save", ex.Message);
			}
			finally
			{
				semaphore.Release();
			}
			return result;
		}

		/// <summary>
		/// Outside unlimited mode, work may go on only while allowed bytes strictly exceed consumed
		/// bytes. An allowance of 100 with 100 consumed returns false.
		/// </summary>
		public bool CanProceed
		{
			get
			{
				if (unlimitedBytesAllowed)
				{
					return true;
				}
				else
				{
					var currentBytesAllowed = Interlocked.Read(ref totalBytesAllowed);
					var currentBytesConsumed = Interlocked.Read(ref totalBytesConsumed);
					return currentBytesAllowed > currentBytesConsumed;
				}
			}
		}

		/// <summary>
		/// Adds to both the running byte total and the consumed count, and returns the new consumed
		/// value.
		/// </summary>
		internal long AddConsumedBytes(long bytes)
		{
			Interlocked.Add(ref TotalBytes, bytes);
			return Interlocked.Add(ref totalBytesConsumed, bytes);
		}

		/// <summary>
		/// Sets the allowance from the current license and clears consumption. Unlimited mode
		/// zeroes both counters and returns -1; otherwise the result is the licensed byte count.
		/// </summary>
		internal long ApplyLicensedUnits()
		{
			long result = 0;
			unlimitedBytesAllowed = Product.UnlimitedUnitsPurchased;
			if (unlimitedBytesAllowed)
			{
				Interlocked.Exchange(ref totalBytesAllowed, 0);
				Interlocked.Exchange(ref totalBytesConsumed, 0);
				result = -1;
			}
			else
			{
				
				result = Product.LicensedUnitsInBytes;

				if (totalBytesAllowed < 0)
				{
					Interlocked.Exchange(ref totalBytesAllowed, 0);
				}

				Interlocked.Exchange(ref totalBytesAllowed, result);
				Interlocked.Exchange(ref totalBytesConsumed, 0);

			}
			return result;
		}

		/// <summary>
		/// Used in the following situations
		/// 1. WHen uninstallation is done and subsequent installation is performed using the same license key
		/// </summary>
		internal bool SyncBytesAllowed()
		{
			// Returns true only when a limited license's byte count differs from the loaded
			// allowance, which tells `SyncStats` to save. In the unlimited case the in-memory
			// state changes but false is returned.
			bool result = false;
			if (Product.UnlimitedUnitsPurchased)
			{
				unlimitedBytesAllowed = true;
				Interlocked.Exchange(ref totalBytesAllowed, 0);
			}
			else
			{
				if (totalBytesAllowed != Product.LicensedUnitsInBytes)
				{
					ErrorLogger.Instance().WriteWarning(Guid.Empty, nameof(ProductStatisticsManager), nameof(SyncBytesAllowed), "It seems that the license file would have changed due to uninstall and reinstall.", $"Total Bytes in Statistics: {totalBytesAllowed}\tTotal Bytes in License: {Product.LicensedUnitsInBytes}");
					result = true;
				}
				unlimitedBytesAllowed = false;
				Interlocked.Exchange(ref totalBytesAllowed, Product.LicensedUnitsInBytes);
			}
			return result;
		}

		/// <summary>
		/// Closes this process's handle to the named semaphore; other processes keep their own
		/// handles.
		/// </summary>
		public void Dispose()
		{
			if (semaphore != null)
			{
				semaphore.Close();
				semaphore.Dispose();
			}
		}

		/// <summary>
		/// Opens, loads and disposes a manager in one call. On a load failure it returns default
		/// statistics. If an exception escapes, such as while opening the semaphore, it logs and
		/// returns null.
		/// </summary>
		public static ProductStatistics GetStatistics()
		{
			ProductStatistics result = null;
			try
			{
				using (var mgr = new ProductStatisticsManager())
				{
					if (mgr.LoadStatistics())
					{
						result = mgr.Statistics;
					}
					else
					{
						result = new ProductStatistics();
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductStatisticsManager), nameof(GetStatistics), ex.Message);
			}
			return result;
		}

		/// <summary>
		/// Thread-safe increments returning the new count; they change memory only until
		/// `SaveStatistics` runs.
		/// </summary>
		internal long IncrementFolders()
		{
			return Interlocked.Increment(ref TotalFolders);
		}
		internal long IncrementFiles()
		{
			return Interlocked.Increment(ref TotalFiles);
		}
		internal static string StatisticsFilePath
		{
			get
			{
				return filePath;
			}
		}

		public ProductStatistics Statistics
		{
			get
			{
				return current;
			}
		}
		
		
	}
}
