/*
 * Entry point for one archive or restore run. One command-line argument selects the mode:
 * `<ProgramData>` only sets folder permissions and exits; a restore keyword runs a restore;
 * anything else is taken as the archive name. The order matters: configuration is loaded, the
 * argument is validated (setting the archive name), and then logging starts with a header that
 * includes that name. Only after that are the registry version data and main window shown. When
 * validation or logging fails, a single timestamped line goes to a per-run `.err` file in the log
 * folder instead.
 */
using Core.Settings;
using Diagnostics2;
using System;
using System.Diagnostics;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Windows;

namespace Core
	{
	public class Startup
	{
		/// <summary>
		/// Set by `TryValidateArgs`; it chooses the restore log folder and "Restore" task type
		/// instead of the archive ones.
		/// </summary>
		public static bool _isRestoreJob = false;
		static bool IsScheduleRun
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Because `IsScheduleRun` returns false, this equals `Environment.UserInteractive`.
		/// </summary>
		static bool DoesRequireCredentialPrompt
		{
				get
				{
						try
						{
						return Environment.UserInteractive && !IsScheduleRun;
						}
						catch (Exception ex)
						{
								ErrorLogger.Instance().WriteError(Guid.Empty, nameof(Startup), nameof(DoesRequireCredentialPrompt), ex.Message);
						}
						return false;
				}
		}


		/// <summary>
		/// `STAThread` is required because the method goes on to create WPF windows and message
		/// boxes.
		/// </summary>
		[STAThread]
		public static void Main(string[] args)
		{
			try
			{

				// The `<ProgramData>` mode returns before any configuration or logging is set up.
				if (ConfigureApplicationWhenApplicationDataFolderIsSetToProgramData(args))
				{
					return;
				}
				// Setting the working folder to the executable's folder lets relative paths
				// resolve next to the program.
				Environment.CurrentDirectory = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
				Product.RetrieveProductConfigurationInformation();
				Product.RetrieveProductGeneralSettingsInformation();
				EnsureRunAsAdmin();
				Product.ArchiveJobId = Guid.NewGuid();

				// Named with the new job id in "N" form (32 hex digits, no hyphens), so each run
				// writes its own fallback file.
				var fallbackLogFilePath = Path.Combine(Product.LogFolder, $"{Product.ArchiveJobId.ToString("N")}.err");

				// Prefixes text with a yyyyMMdd-HHmmss timestamp and a tab, and ends it with a
				// newline.
				Func<string, string> text = (text_part) =>
					string.Format("{0:yyyyMMdd-HHmmss}\t{1}\n", DateTime.Now, text_part);

				// Exactly one argument is accepted; zero or two arguments are recorded in the
				// fallback file and the run ends.
				if (!TryValidateArgs(args))
				{
					var infoText = string.Format("{0}\t{1}", "Specified command line parameters aren't valid. Please refer help document for more information", string.Join("\t", args));
					File.WriteAllText(fallbackLogFilePath, text(infoText));
					return;
				}

				if (_isRestoreJob)
				{
					var restoreTimeStampLogsFolder = Product.RestoreTimestampLogsFolder;
					if (!Directory.Exists(restoreTimeStampLogsFolder))
					{
						Directory.CreateDirectory(restoreTimeStampLogsFolder);
					}
					if (!InitializeLoggingService(restoreTimeStampLogsFolder, taskType: "Restore"))
					{
						File.WriteAllText(fallbackLogFilePath, text($"Unable to create log file for '{Product.ArchiveName}'. Hence, the application is closed"));
						return;
					}
				}
				else
				{
					var archiveTimestampLogsFolder = Product.ArchiveTimestampLogsFolder;
					if (!Directory.Exists(archiveTimestampLogsFolder))
					{
						Directory.CreateDirectory(archiveTimestampLogsFolder);
					}
					if (!InitializeLoggingService(archiveTimestampLogsFolder, taskType: "Archive"))
					{
						File.WriteAllText(fallbackLogFilePath, text($"Unable to create log file for '{Product.ArchiveName}'. Hence, the application is closed"));
						return;
					}
				}

				// The registry update logs its own failure and does not stop startup.
				UpdateApplicationInformationInRegistry();

				var app = new App();
				app.ShowMainWindow();
				// Logging is disposed once `ShowMainWindow` returns.
				if (ErrorLogger.Instance() != null)
				{
					ErrorLogger.DisposeLoggingService();
				}

			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message);
			}

		}
		private static void UpdateApplicationInformationInRegistry()
		{
			try
			{
				var registryData = new VersionSettings();
				registryData.OSVersion = Environment.OSVersion.ToString();
				registryData.ProductVersion = Product.Version;
				registryData.SnapVersion = 100; // currently working with only one record
				registryData.Save();
			}
			catch (Exception ex)
			{
				ErrorLogger.Instance().WriteError(Guid.Empty, nameof(Startup), nameof(DoesRequireCredentialPrompt), ex.Message);
			}
		}
		/// <summary>
		/// For the single argument `&lt;ProgramData&gt;`, grants everyone Modify on the product's
		/// common application data folder, if that folder exists. Because the rule is inherit-only,
		/// it applies to contained files and subfolders, not to the folder itself. Returns true
		/// whenever the argument matched, even if the folder was missing.
		/// </summary>
		static bool ConfigureApplicationWhenApplicationDataFolderIsSetToProgramData(string[] args)
		{
			if ((args.Length == 1) && (args[0].Equals("<ProgramData>", StringComparison.InvariantCultureIgnoreCase)))
			{
				var commonProgramData = new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"Pelvera\Dockit Archiver\11x"));
				if (commonProgramData.Exists)
				{
					var commonProgramData_DirectorySecurity = commonProgramData.GetAccessControl();
					var access = new FileSystemAccessRule(
						identity: new SecurityIdentifier(WellKnownSidType.WorldSid, null),
						fileSystemRights: FileSystemRights.Modify,
						inheritanceFlags: InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
						propagationFlags: PropagationFlags.InheritOnly,
						type: AccessControlType.Allow
					);
					commonProgramData_DirectorySecurity.AddAccessRule(access);
					commonProgramData.SetAccessControl(commonProgramData_DirectorySecurity);
				}
				return true;
			}

			return false;
		}

		/// <summary>
		/// With one argument, "/Restore" or "DockitArchiverRestoreJob" in any case selects restore.
		/// Any other text, such as "Weekly", becomes `Product.ArchiveName`. Any other argument
		/// count fails.
		/// </summary>
		static bool TryValidateArgs(string[] args)
		{
			if (args.Length == 1)
			{
				var arg1 = args[0];
				if (
					string.Equals(arg1, "/Restore", StringComparison.InvariantCultureIgnoreCase)
					||
					string.Equals(arg1, "DockitArchiverRestoreJob", StringComparison.InvariantCultureIgnoreCase)
				)
				{
					_isRestoreJob = true;
				}
				else
				{
					Product.ArchiveName = arg1;
				}
			}
			else
			{
				return false;
			}
			return true;
		}
		static void EnsureRunAsAdmin()
		{
		}
		/// <summary>
		/// Reloads product information and starts the logger in the given folder, with a header of
		/// version, archive name, archive folder, job id and log folder. Any exception is swallowed
		/// and reported only as a false result.
		/// </summary>
		public static bool InitializeLoggingService(string logFolderPath, string taskType)
		{
			var result = false;
			try
			{
				Product.RetrieveProductInformation();
				var configuration = new System.Collections.Generic.Dictionary<string, string>();
				configuration.Add("Version", Product.Version);
				configuration.Add("Archive Name", Product.ArchiveName);
				configuration.Add("Archive Folder Path", Product.ArchiveFolder);
				configuration.Add("Archive Instance ID", Product.ArchiveJobId.ToString("D"));
				configuration.Add("Log Folder Path", logFolderPath);
				ErrorLogger.Initialize(logFolderPath, taskType, configuration);
				result = true;
			}
			catch
			{ }

			return result;
		}







	}
}
