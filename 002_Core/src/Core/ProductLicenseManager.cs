/*
 * Checks, registers and displays the product license through a third-party license object, then
 * copies what it reports into the static `Product` settings. Every public entry point
 * (`CheckLicense`, `Register`, `ShowAboutDialog`) first refreshes the license state, then calls
 * `UpdateLicenseInformation` to publish it. It then updates the persisted statistics so that the
 * allowed byte budget matches the license. `CanProceed` turns the stored evaluation type into the
 * yes/no answer that callers receive. The data-folder change handler saves the new folder in the
 * configuration, may copy the old folder's contents across, and restarts logging so that later
 * writes follow the new location.
 */
using Configuration;
using Diagnostics2;
using System;
using System.Globalization;
using System.IO;
using System.Windows;

namespace Core
{
	public class ProductLicenseManager
	{
		/// <summary>
		/// Last evaluation type returned by the license object; `CanProceed` and
		/// `UpdateLicenseInformation` read it, so it must be set before either runs.
		/// </summary>
		private EvalTypes eval_type;
		/// <summary>
		/// Replaced on every `Initialize`, so any state it held before is dropped when
		/// `ShowAboutDialog` re-initializes.
		/// </summary>
		ZalvaVik.Fennodex_LicEvaluation license_object;
		public ProductLicenseManager()
		{
			Initialize();
		}

		/// <summary>
		/// Configures a fresh license object with the product's paths, names, version and log file
		/// before any evaluation or registration call uses it. The log file is named from the short
		/// name, so a short name of "Arch" gives "Arch.txt" in the log folder.
		/// </summary>
		private void Initialize()
		{
			license_object = new ZalvaVik.Fennodex_LicEvaluation();
			license_object.SetAppPath(Product.CommonApplicationDataFolderPath);
			license_object.ProductLongName = Product.FullName;
			license_object.ProductShortName = Product.ShortName;
			license_object.ProductVersion = Product.Version;
			license_object.SetCopyrightString(Product.CopyRight);
			// Dialogs are suppressed here, so evaluation runs silently; only `ShowAboutDialog`
			// asks the license object for UI.
			license_object.ToShowDialog = false;
			bool result = false;
			license_object.SetProductTitle(Product.FullName, ref result);
			license_object.ProductLogFilePath = Path.Combine(Product.LogFolder, string.Format("{0}.txt", Product.ShortName));

		}

		/// <summary>
		/// Evaluates the license, publishes it to `Product`, then brings the statistics file in
		/// line with it. Returns `CanProceed`, or false if anything throws, with the exception
		/// message logged.
		/// </summary>
		public bool CheckLicense()
		{
			try
			{
				eval_type = (EvalTypes)license_object.Evaluation(Product.ShortName, Product.Version, 1);
				UpdateLicenseInformation();
				// With no statistics file yet, `RefreshStats` writes one with the full licensed
				// budget and zero consumption. An existing file only gets its allowance re-synced,
				// which keeps the consumed bytes already recorded.
				if (!File.Exists(ProductStatisticsManager.StatisticsFilePath))
				{
					RefreshStats();
				}
				else
				{
					SyncStats();
				}
				return CanProceed;
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "CheckLicense", ex.Message);
			}
			return false;
		}

		/// <summary>
		/// Registers a key using the contents of two files from the common application data folder.
		/// If either file is missing, `ReadAllText` throws, the method logs the error and returns
		/// false without registering.
		/// </summary>
		public bool Register(string licenseKey, ref string actionResultMessage)
		{
			try
			{
				actionResultMessage = string.Empty;
				string program_data_folder_vsscfg = File.ReadAllText(Path.Combine(Product.CommonApplicationDataFolderPath, "Fennodex.cfg"));
				string user_data_folder_vsscfg = File.ReadAllText(Path.Combine(Product.CommonApplicationDataFolderPath, "Fennodex.lic"));

				eval_type = (EvalTypes)license_object.RegisterProduct(licenseKey, program_data_folder_vsscfg, user_data_folder_vsscfg, ref actionResultMessage);
				UpdateLicenseInformation();
				// The license's valid-from date is recorded as the evaluation start date only on
				// registration, not on every check.
				Product.EvalStartedDate = license_object.ValidFromDate;
				// `RefreshStats` (through `ApplyLicensedUnits`) resets consumed bytes to zero, so
				// a successful registration starts the budget afresh.
				RefreshStats();
				return CanProceed;
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "Register", ex.Message);
			}

			return false;
		}

		/// <summary>
		/// Shows the license object's About dialog, then re-reads the license, because the user may
		/// have activated or changed it there.
		/// </summary>
		public void ShowAboutDialog()
		{
			bool licenseActivated = false;
			// Set only if the license object invokes this callback during the dialog; it decides
			// whether the statistics are reset afterwards.
			ZalvaVik.Fennodex_LicEvaluation.LicenseActivatedCallback activationCallback = (a, b) =>
			 {
				 licenseActivated = true;
			 };
			try
			{
				license_object.ShowAboutDialog(
					   objOwnerForm: null,
					   loadAtStartup: false,
					   productLogo: null,
					   programFilesPath: Product.ProgramFilesPath,
					   appDataPath: Product.CommonApplicationDataFolderPath,
					   userDataPath: Product.CommonUserDataFolderPath,
					   appDataFolderName: Product.ShortName,
					   showAppDataFolderChangeTooltip: false,
					   handler: OnAppDataFolderChange,
					   licenseActivationHandler: activationCallback,
					   UpgradeHandler: a => System.Diagnostics.Process.Start("www.pelvera.example"),
					   sLanguageCode: 1033
				   );
				// A new license object is built before re-checking, so the check reflects anything
				// the dialog changed rather than stale state.
				this.Initialize();
				this.CheckLicense();
				// `CheckLicense` has already synced or created the statistics; an activation also
				// resets them through `RefreshStats`, zeroing consumption against the new
				// allowance.
				if (licenseActivated)
				{
					RefreshStats();
				}
				return;
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "ShowAboutDialog", ex.Message);
			}
		}

		/// <summary>
		/// Called by the About dialog when the user moves the data folder. It saves and reloads the
		/// configured path, makes sure the new folder exists, and copies the old contents across
		/// only under the conditions checked below. Errors at any step are logged with both paths.
		/// </summary>
		public void OnAppDataFolderChange(string oldAppDataPath, string newAppDataPath)
		{
			try
			{
				var configurationManager = new ProductConfigurationManager();
				configurationManager.Configuration.CommonUserDataFolderPath = newAppDataPath;
				configurationManager.Save();
				// Reloads `Product` settings so that `CommonUserDataFolderPath` now returns the
				// saved new path; the steps that follow rely on that.
				Product.RetrieveProductConfigurationInformation();
				if (!Directory.Exists(Product.CommonUserDataFolderPath))
				{
					Directory.CreateDirectory(Product.CommonUserDataFolderPath);
				}
				var currentUserDataFolderInfo = new DirectoryInfo(Product.CommonUserDataFolderPath);
				var previousUserDataFolderInfo = new DirectoryInfo(oldAppDataPath);
				// True when the new folder lies inside the old one. For example, old `C:\Data\App`
				// and new `C:\Data\App\Restore` gives true. The trailing backslash keeps
				// `C:\Data\App2` from matching.
				var folderChangeIsDueToRestore = currentUserDataFolderInfo.FullName.StartsWith(previousUserDataFolderInfo.FullName + @"\", StringComparison.InvariantCultureIgnoreCase);

				// The log entry is written on a background task, so its order relative to the
				// copy's log entries is not fixed.
				System.Threading.Tasks.Task.Factory.StartNew(() => {
					ErrorLogger.Instance().WriteLine(Guid.Empty, "ProductLicenseManager", "OnAppDataFolderChange", currentUserDataFolderInfo.FullName, previousUserDataFolderInfo.FullName);
				});
				// Copies only when the folders differ, the old path ends with the fixed folder
				// name, and the new folder is not nested inside the old one. Copying into a nested
				// folder would walk into its own output.
				if (
					!string.Equals(currentUserDataFolderInfo.FullName, previousUserDataFolderInfo.FullName, StringComparison.InvariantCultureIgnoreCase)
					&& oldAppDataPath.EndsWith(@"Dockit Archiver", StringComparison.InvariantCultureIgnoreCase)
					&& !folderChangeIsDueToRestore
				)
				{
					// When no process named "Core" is found, the copy runs without asking. When
					// one is found, or the check itself fails, the user must confirm with Yes.
					if (!CanShowCopyPreviousSettingsToNewLocation
					|| MessageBox.Show(
						$"Archiver Job is currently running. You will be able to copy all contents that are available upto this instance. \r\n\r\nDo you wish to proceed?\r\n\r\nNote: You can manually copy all application settings and data later from the old folder location to the new folder location.",
						"Copy Data",
						MessageBoxButton.YesNo,
						MessageBoxImage.Question
					) == MessageBoxResult.Yes)
					{
						CopyDirectoryRecursively(previousUserDataFolderInfo, currentUserDataFolderInfo);
						// The logger is disposed and re-initialized after the copy so that it is
						// set up again with the reloaded settings.
						RefreshLogService();
					}
				}
				else
				{
					ErrorLogger.Instance().WriteWarning(Guid.Empty, nameof(ProductLicenseManager), nameof(OnAppDataFolderChange), "Move or copy operation not triggered", newAppDataPath, oldAppDataPath);
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "OnAppDataFolderChange", oldAppDataPath, newAppDataPath, ex.Message);
			}
		}

		/// <summary>
		/// Copies (or with `isMove`, moves) every file of `source` into `destination`, then
		/// recurses into each subdirectory, creating it under `destination`. A failure on one file
		/// or subdirectory is logged and skipped. Only an error outside those inner handlers, such
		/// as listing `source`, shows a warning box.
		/// </summary>
		void CopyDirectoryRecursively(DirectoryInfo source, DirectoryInfo destination, bool isMove = false)
		{
			try
			{
				if (isMove)
				{
					foreach (FileInfo file in source.GetFiles())
					{
						try
						{
							file.MoveTo(Path.Combine(destination.FullName, file.Name));
						}
						catch (Exception exForFile)
						{
							ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "MoveFiles", file.FullName, destination.FullName, exForFile.Message);
						}
					}
				}
				else
				{
					foreach (FileInfo file in source.GetFiles())
					{
						try
						{
							// `CopyTo` without overwrite throws when the target file already
							// exists, so such files are logged and left as they are in the
							// destination.
							file.CopyTo(Path.Combine(destination.FullName, file.Name));
						}
						catch (Exception exForFile)
						{
							ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "CopyFiles", file.FullName, destination.FullName, exForFile.Message);
						}
					}
				}

				foreach (DirectoryInfo subDir in source.GetDirectories())
				{
					try
					{
						// `CreateSubdirectory` succeeds if the folder already exists, so copying
						// into a partly filled tree merges into it.
						CopyDirectoryRecursively(subDir, destination.CreateSubdirectory(subDir.Name), isMove);
					}
					catch (Exception exForDirectory)
					{
						ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "Recursive", subDir.FullName, destination.FullName, exForDirectory.Message);
					}

				}

				// In move mode the source folder is deleted only when it has no files and no
				// subfolders left, so anything that failed to move stays in place.
				if (isMove)
				{
					try
					{
						if (Directory.GetDirectories(source.FullName).Length == 0)
						{
							if (Directory.GetFiles(source.FullName).Length == 0)
							{
								source.Delete();
							}
							else
							{
								ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "Delete empty directory", source.FullName, "The directory still contains some files");
							}
						}
						else
						{
							ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "Delete empty directory", source.FullName, "The directory still contains some sub-directories");
						}
					}
					catch (Exception exForMoveCleanup)
					{
						ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), "Delete empty directory", source.FullName, destination.FullName, exForMoveCleanup.Message);
					}
				}
			}
			catch (Exception exGlobal)
			{
				// The message uses `Product.ShortName` as the caption.
				MessageBox.Show($"Unable to copy existing settings to the new location due to the following error\n\n{exGlobal.Message}", Product.ShortName, MessageBoxButton.OK, MessageBoxImage.Warning);
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), nameof(CopyDirectoryRecursively), source.FullName, destination.FullName, exGlobal.Message);
			}

		}

		/// <summary>
		/// True when at least one process named "Core" exists, which decides whether the user is
		/// asked before copying. Any exception also yields true, so a failed check falls back to
		/// asking.
		/// </summary>
		bool CanShowCopyPreviousSettingsToNewLocation
		{
			get
			{
				bool result = false;
				try
				{

					var currentProcesses = System.Diagnostics.Process.GetProcessesByName("Core");
					result = currentProcesses != null && currentProcesses.Length != 0;
				}
				catch (InvalidOperationException exBenign)
				{
					// The log entries use the label "EnsureApplicationInstanceRunning", not this
					// property's name.
					result = true;
					ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "EnsureApplicationInstanceRunning", exBenign.Message);
				}
				catch (Exception exGlobal)
				{
					result = true;
					ErrorLogger.Instance().WriteError(Guid.Empty, "ProductLicenseManager", "EnsureApplicationInstanceRunning", exGlobal.Message);
				}
				return result;
			}
		}

		/// <summary>
		/// Disposes the current logging service and starts a new one through `Product`; a failure
		/// is shown to the user rather than logged.
		/// </summary>
		void RefreshLogService()
		{
			try
			{
				ErrorLogger.DisposeLoggingService();
				Product.InitializeLoggingService();
			}
			catch (Exception ex)
			{
				MessageBox.Show($"Unable to refresh log service due to the following error.\n\n{ex.Message}", Product.Name, MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}



		/// <summary>
		/// Defaults to true. `Expired` is always false. `Eval`, `NFRLicense` and `Consulting`
		/// depend on whether the evaluation period has expired. Any other type passes
		/// unconditionally.
		/// </summary>
		bool CanProceed
		{
			get
			{
				bool result = true;
				switch (eval_type)
				{
					case EvalTypes.Expired:
						result = false;
						break;
					case EvalTypes.Eval:
					case EvalTypes.NFRLicense:
					case EvalTypes.Consulting:
						result = !Product.IsEvalPeriodExpired;
						break;

				}
				return result;
			}
		}
		/// <summary>
		/// Copies every licensing detail from the license object into `Product`, using the
		/// `eval_type` set by the caller, then derives the licensed size from the license's limit
		/// table.
		/// </summary>
		void UpdateLicenseInformation()
		{
			Product.EvalType = eval_type;
			Product.IsEvalPeriodStarted = license_object.IsEvalPeriodStarted;
			Product.IsEvalPeriodExpired = license_object.IsEvalPeriodExpired;

			Product.LicenseType = license_object.LicenseType;
			Product.LicenseDescription = license_object.LicenseDescription;
			Product.LicenseDisplayName = license_object.LicenseDisplayName;
			Product.CustomerName = license_object.CustomerName;
			Product.LicenseEdition = license_object.LicenseEdition;

			Product.EvalTotalPeriod = license_object.GetTotalPeriod();
			Product.EvalNthDay = license_object.GetNthDay();
			// With a total period of 30 and day 12, this gives "This is a 30-day evaluation
			// version of …" and "You are on day '12' of your '30' day evaluation period."
			Product.EvalMessage = string.Format("This is a {0}-day evaluation version of {1}.", Product.EvalTotalPeriod, Product.FullName);
			Product.EvalDayOnMessage = string.Format("You are on day '{0}' of your '{1}' day evaluation period.", Product.EvalNthDay, Product.EvalTotalPeriod);


			Product.ValidFromDate = license_object.ValidFromDate;
			// A blank display name from the license falls back to the fixed labels "Valid From"
			// and "Valid Until".
			Product.ValidFromDisplayName = string.IsNullOrWhiteSpace(license_object.ValidFromDisplayName) ? "Valid From" : license_object.ValidFromDisplayName;
			Product.ValidUntilDate = license_object.ValidUntilDate;
			Product.ValidUntilDisplayName = string.IsNullOrWhiteSpace(license_object.ValidUntilDisplayName) ? "Valid Until" : license_object.ValidUntilDisplayName;


			// Both branches read the same maintenance dates; only the expired flag differs.
			if (license_object.IsMaintenanceExpired(string.Empty))
			{
				Product.IsMaintenanceExpired = true;
				Product.MaintenanceStartDate = license_object.GetMaintenanceStartDate(string.Empty);
				Product.MaintenanceExpiryDate = license_object.GetMaintenanceExpiryDate(string.Empty);
			}
			else
			{
				Product.IsMaintenanceExpired = false;
				Product.MaintenanceStartDate = license_object.GetMaintenanceStartDate(string.Empty);
				Product.MaintenanceExpiryDate = license_object.GetMaintenanceExpiryDate(string.Empty);
			}
			Product.LicenseCount = license_object.GetNumLicense();

			try
			{
				// With no limit table, the size is 0 and `UnlimitedUnitsPurchased` keeps its
				// previous value. An empty table changes neither value.
				if (license_object.LicenseLimit == null)
				{
					Product.LicensedUnitsInGB = 0;
				}
				else
				{
					// Only the first entry is used, since every branch breaks. Blank or
					// "Unlimited" means unlimited (size -1). "500" parses with the invariant
					// culture to 500. Unparseable text gives 0.
					foreach (var kvp in license_object.LicenseLimit)
					{
						var licensedUnits = kvp.Value;
						if (string.IsNullOrWhiteSpace(licensedUnits) || string.Equals(licensedUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase))
						{
							Product.UnlimitedUnitsPurchased = true;
							Product.LicensedUnitsInGB = -1D;
							break;
						}
						else
						{
							Product.UnlimitedUnitsPurchased = false;
							double unitCount = 0;
							if (double.TryParse(licensedUnits, NumberStyles.Any, CultureInfo.InvariantCulture, out unitCount))
							{
								Product.LicensedUnitsInGB = unitCount;
								break;
							}
							else
							{
								Product.LicensedUnitsInGB = 0;
								break;
							}
						}
					}
				}


			}
			catch (Exception ex)
			{
				Product.LicensedUnitsInGB = 0;
				ErrorLogger.Instance().WriteError(Guid.Empty, "LicenseManager", "FetchLicenseInformation", "Failed upon processing license content limit", ex.Message);
			}

		}

		/// <summary>
		/// Loads the statistics (defaults if no file exists), replaces the allowance with the
		/// licensed bytes, resets consumed bytes to zero, and saves. Nothing is saved if loading
		/// fails.
		/// </summary>
		void RefreshStats()
		{
			try
			{
				using (var mgr = new ProductStatisticsManager())
				{
					if (mgr.LoadStatistics())
					{
						var licUnits = mgr.ApplyLicensedUnits();
						mgr.SaveStatistics();
						ErrorLogger.Instance().WriteLine(Guid.Empty, nameof(ProductLicenseManager), "UpdateLicensedUnits", Product.UnlimitedUnitsPurchased ? "Unlimited migration units enabled" : $"Available units in {licUnits:2} GB");
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), "UpdateLicensedUnits", ex.Message);
			}
		}

		/// <summary>
		/// Loads the statistics and updates only the allowance, keeping consumed bytes. It saves
		/// only when `SyncBytesAllowed` reports a change.
		/// </summary>
		void SyncStats()
		{
			try
			{
				using (var mgr = new ProductStatisticsManager())
				{
					if (mgr.LoadStatistics())
					{
						if (mgr.SyncBytesAllowed())
						{
							mgr.SaveStatistics();
						}
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ProductLicenseManager), "UpdateLicensedUnits", ex.Message);
			}
		}
	}
}
