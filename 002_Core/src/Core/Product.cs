/*
 * Holds process-wide product state as static members: identity strings, license and evaluation
 * values, folder paths, loaded settings and the single-instance lock. The static constructor sets
 * defaults, including a UTC timestamp that stays fixed for the process, and builds a lazily read
 * restore settings object. Startup methods then refine this state:
 * RetrieveProductConfigurationInformation can move CommonUserDataFolderPath,
 * RetrieveProductGeneralSettingsInformation sets the archive repository folder, and
 * InitializeLoggingService creates the log folder and initializes ErrorLogger. Most folder
 * properties are recomputed on every read from CommonUserDataFolderPath,
 * CommonArchiveRepositoryFolderPath, ArchiveName and TimeStamp, so they follow later changes to
 * those values.
 */
using Core.Settings;
using Core.Restore.Models;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.IO;
using System.Reflection;
using System.Runtime.Versioning;
using System.Xml.Serialization;
using Core.Utilities;
using Core.FileSystem;
using Diagnostics2;
using Configuration;

namespace Core
{
    public class Product
    {
        public static Core.Settings.ThresholdSettings Threshold = new Core.Settings.ThresholdSettings();

        /// <summary>
        /// Named marker values for license units; ZeroUnits is the starting value of
        /// LicensedUnitsInGB.
        /// </summary>
        internal const double UnlimitedUnitsMarker = -1d;
        internal const double ZeroUnits = 0d;

        public const string ClientID = "00000000-0000-0000-0000-000000000000";
        public static readonly string[] TeamScopes = new string[] { "user.read", "user.read.all", "user.readwrite.all", "group.read.all", "group.readwrite.all", "organization.read.all", "directory.read.all", "organization.readwrite.all", "directory.readwrite.all" };
        public const string TeamCacheFileName = "Team_57AC30D4-242A-4407-A462-BCFB176783B2.bin3";
        public const string OneDriveCacheFileName = "OneDrive_57AC30D4-242A-4407-A462-BCFB176783B2.bin3";
        public static readonly string[] OneDriveScopes = new string[] { "Sites.FullControl.All", "User.Read", "Organization.Read.All", "Directory.Read.All", "Organization.ReadWrite.All", "Directory.ReadWrite.All", " Directory.AccessAsUser.All", "Financials.ReadWrite.All" };
        public const string OnlineCacheFileName = "Online_57AC30D4-242A-4407-A462-BCFB176783B2.bin3";
        public static readonly string[] OnlineScopes = new string[] { "Sites.FullControl.All", "User.Read", "Organization.Read.All", "Directory.Read.All", "Organization.ReadWrite.All", "Directory.ReadWrite.All", " Directory.AccessAsUser.All", "Financials.ReadWrite.All" };

        static Product()
        {
            ArchiveJobId = Guid.Empty;
            ArchiveName = string.Empty;
            // The timestamp is taken once, at type initialization, from UTC time in
            // yyyyMMdd-HHmmss form. Because TimeStamp has a private setter, every timestamp folder
            // built in this process shares the same name.
            TimeStamp = string.Format("{0:yyyyMMdd-HHmmss}", DateTime.UtcNow);
            LicensedUnitsInGB = ZeroUnits;
            UnlimitedUnitsPurchased = false;
            CommonUserDataFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver");
            CommonArchiveRepositoryFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver", "Archives");
            Name = "Dockit Archiver";
            ShortName = "Dockit Archiver";
            FullName = "Dockit Archiver";
            // Initial version string. RetrieveProductInformation replaces it with the entry
            // assembly's file version, or with 1.0 if that lookup throws.
            Version = "10.0";
            CopyRight = "Copyright © 2018 Pelvera. All rights reserved.";
            Contact = "Email: support@product.example   Web: www.product.example";
            FileSystemHandler.CreateHandler();

            // These paths are built from CommonUserDataFolderPath as it stands now, and the lambda
            // captures the resulting string. The restore Detail.xml location therefore stays under
            // the default folder even if RetrieveProductConfigurationInformation later moves
            // CommonUserDataFolderPath.
            string restoreSettingsFolderPath = Path.Combine(
                CommonUserDataFolderPath,
                "Restore",
                "Settings"
            );
            string restoreDetailsXmlFilePath = Path.Combine(
                restoreSettingsFolderPath,
                "Detail.xml"
            );
            // The file is read on the first RestoreSettings access, not here. PublicationOnly lets
            // racing threads each run the factory and keeps the first finished value for all of
            // them. An exception from deserialization is not cached, so a later access tries
            // again.
            _restoreSettings = new Lazy<RestoreSettings>(() =>
            {
                if (File.Exists(restoreDetailsXmlFilePath))
                {
                    return XmlSerializationManager<RestoreSettings>.Deserialize(
                        restoreDetailsXmlFilePath
                    );
                }
                else
                {
                    return new RestoreSettings();
                }
            }, System.Threading.LazyThreadSafetyMode.PublicationOnly);
        }

        public static string Name { get; internal set; }

        public static string ShortName { get; internal set; }

        public static string FullName { get; internal set; }

        public static string Version { get; internal set; }

        public static string ShortVersion { get; internal set; }

        public static string ApplicationName { get; internal set; }

        public static string EditionName { get; internal set; }

        public static int RecordCount { get; internal set; }

        public static string Contact { get; internal set; }

        public static string CopyRight { get; internal set; }

        public static string CustomerName { get; internal set; }

        public static string EvalDayOnMessage { get; internal set; }

        public static string EvalSiteID { get; set; }

        public static string EvalMessage { get; internal set; }

        public static short EvalNthDay { get; internal set; }

        public static short EvalTotalPeriod { get; internal set; }

        public static Core.EvalTypes EvalType { get; internal set; }

        public static bool IsEvalPeriodExpired { get; internal set; }

        public static bool IsEvalPeriodStarted { get; internal set; }

        public static string EvalStartedDate { get; internal set; }

        public static string LicenseCount { get; internal set; }

        public static string LicenseDescription { get; internal set; }

        public static string LicenseDisplayName { get; internal set; }

        public static string LicenseEdition { get; internal set; }

        public static string LicenseType { get; internal set; }

        public static string ValidFromDate { get; internal set; }

        public static string ValidFromDisplayName { get; internal set; }

        public static string ValidUntilDate { get; internal set; }

        public static string ValidUntilDisplayName { get; internal set; }

        public static bool UnlimitedUnitsPurchased { get; internal set; }

        public static double LicensedUnitsInGB { get; internal set; }

        public static string MaintenanceExpiryDate { get; internal set; }

        public static bool IsMaintenanceExpired { get; internal set; }

        public static string MaintenanceStartDate { get; internal set; }

        public static bool UseSystemDateFormat { get; set; }

        public static bool UseCustomDateFormat { get; set; }

        public static bool UseNativeFileSystemApi
        {
            get 
            {
                // Archive repository settings win when set, then general settings, and true when
                // neither gives a value. For example, a null RepoSettings and a GeneralSettings
                // value of false give false.
                return RepoSettings?.UseNativeFileSystemApi ?? GeneralSettings?.UseNativeFileSystemApi ?? true;
            }
        }

        public static string TempFolder { get { return Path.Combine(CommonUserDataFolderPath, "Temp"); } }

        public static long LicensedUnitsInBytes
        {
            get
            {
                // Converts gigabytes to bytes with the binary factor 1024³ and truncates toward
                // zero; for example, 1.5 GB gives 1610612736 bytes.
                return (long)(LicensedUnitsInGB * 1024 * 1024 * 1024);
            }
        }

        /// <summary>
        /// Returns true only if the log folder exists or was created and ErrorLogger.Initialize did
        /// not throw; any exception is swallowed and yields false. LogFolder is read at call time,
        /// so RetrieveProductConfigurationInformation must run first for logs to land in a
        /// configured folder. This method also refreshes Version before writing it into the log
        /// headers.
        /// </summary>
        public static bool InitializeLoggingService()
        {
            bool result = false;
            try
            {
                string logFolderPath = Product.LogFolder;
                if (!Directory.Exists(logFolderPath))
                {
                    Directory.CreateDirectory(logFolderPath);
                }

                RetrieveProductInformation();

                Dictionary<string, string> headers = new Dictionary<string, string>();
                headers.Add("Version", Version);
                headers.Add("Log Folder Path", logFolderPath);
                headers.Add("OS Version", System.Environment.OSVersion.ToString());
                ErrorLogger.Initialize(
                    logFolderPath,
                    "DockitArchiver",
                    headers
                );

                result = true;
            }
            catch { }

            return result;
        }

        public static Core.Archive.Models.ArchiveSettings RepoSettings { get; set; }
        public static IJob jobHandler { get; set; }
        static readonly Lazy<RestoreSettings> _restoreSettings;
        public static Core.Restore.Models.RestoreSettings RestoreSettings
        {
            get
            {
                return _restoreSettings.Value;
            }
        }
        public static string TimestampDocumentSetFolder => Path.Combine(ArchiveTimestampFolder, "DocumentSet");
        /// <summary>
        /// Fixed location under the machine-wide application data folder.
        /// ProductConfigurationManager keeps its config file here, so that file does not move with
        /// CommonUserDataFolderPath.
        /// </summary>
        public static string CommonApplicationDataFolderPath { get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"Pelvera\Dockit Archiver\11x"); } }
        /// <summary>
        /// Directory of the running executable, read from the current process's main module on
        /// every access.
        /// </summary>
        public static string ProgramFilesPath { get { return Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName); } }
        public static string CommonUserDataFolderPath { get; internal set; }
        public static string CommonArchiveRepositoryFolderPath { get; set; }
        public static string JobSchedulerProgID { get { return "DockitSPArchiverScheduleMgr.JobScheduler"; } }
        public static string JobSchedulerHandle { get { return "DockitSPArchiverScheduleMgrLIB_1286"; } }
        public static String LogFolder { get { return Path.Combine(CommonUserDataFolderPath, "Logs"); } }
        public static String SettingsFolder { get { return Path.Combine(CommonUserDataFolderPath, "Settings"); } }
        public static String SearchIndexFolder { get { return Path.Combine(CommonUserDataFolderPath, "SearchIndex"); } }
        public static String ArchiveActivityIndexFolder { get { return Path.Combine(CommonUserDataFolderPath, "ArchiveActivityIndex"); } }
        public static String RestoreActivityIndexFolder { get { return Path.Combine(CommonUserDataFolderPath, "RestoreActivityIndex"); } }
        /// <summary>
        /// Both folders use ArchiveName as read at access time. ArchiveSearchIndexFolder sits under
        /// the user data folder and ArchiveFolder under the archive repository.
        /// </summary>
        public static String ArchiveSearchIndexFolder { get { return Path.Combine(CommonUserDataFolderPath, ArchiveName); } }
        public static String ArchiveFolder { get { return Path.Combine(CommonArchiveRepositoryFolderPath, ArchiveName); } }
        public static String ArchiveSettingsFolder { get { return Path.Combine(ArchiveFolder, "Settings"); } }
        public static String RestoreFolder { get { return Path.Combine(CommonUserDataFolderPath, "Restore"); } }
        public static String RestoreTimestampFolder { get { return Path.Combine(RestoreFolder, TimeStamp); } }
        /// <summary>
        /// Per-run archive folder: repository path, then archive name, then the process TimeStamp.
        /// The Logs, Settings and DocumentSet folders sit below it.
        /// </summary>
        public static String ArchiveTimestampFolder { get { return Path.Combine(ArchiveFolder, TimeStamp); } }
        public static String ArchiveTimestampLogsFolder { get { return Path.Combine(ArchiveTimestampFolder, "Logs"); } }
        public static String RestoreTimestampLogsFolder { get { return Path.Combine(RestoreTimestampFolder, "Logs"); } }
        public static String ArchiveTimestampSettingsFolder { get { return Path.Combine(ArchiveTimestampFolder, "Settings"); } }

        public static GeneralSettings GeneralSettings { get { return generalSettings; } }
        /// <summary>
        /// The lock file lives in the Settings folder under CommonUserDataFolderPath, so processes
        /// only contend when they resolve the same user data folder.
        /// </summary>
        public static string LockFilePath { get { return Path.Combine(SettingsFolder, "lock.txt"); } }
        public static ExclusiveLockFile LockFile { get { return lockFile; } }
        public static System.Guid ArchiveJobId { get; internal set; }
        public static string ArchiveName { get; internal set; }
        public static string TimeStamp { get; private set; }
        public static void RetrieveProductInformation()
        {
            try
            {
                // Any exception here, such as one caused by a null entry assembly, leaves Version
                // at 1.0.
                Version = FileVersionInfo.GetVersionInfo(Assembly.GetEntryAssembly().Location).FileVersion;
            }
            catch (Exception _) { Version = "1.0"; }
        }

        /// <summary>
        /// Resolves CommonUserDataFolderPath from the config file, writing a default file first if
        /// none exists. A loaded path is used as-is when it already ends with a backslash and the
        /// product folder name, compared ignoring case. Otherwise that folder name is appended, so
        /// a configured D:\Data becomes D:\Data plus the product folder. A failed load, a null
        /// configured path (which throws in EndsWith) or any other exception falls back to the
        /// common documents folder plus the product folder.
        /// </summary>
        public static void RetrieveProductConfigurationInformation()
        {
            try
            {
                ProductConfigurationManager configurationManager = new ProductConfigurationManager();
                if (!configurationManager.DoesConfigurationFileExist())
                {
                    configurationManager.Save();
                }
                if (configurationManager.Load())
                {
                    if (configurationManager.Configuration.CommonUserDataFolderPath.EndsWith("\\Dockit Archiver", StringComparison.InvariantCultureIgnoreCase))
                    {
                        Product.CommonUserDataFolderPath = configurationManager.Configuration.CommonUserDataFolderPath;
                    }
                    else
                    {
                        Product.CommonUserDataFolderPath = Path.Combine(configurationManager.Configuration.CommonUserDataFolderPath, "Dockit Archiver");
                    }
                }
                else
                {
                    Product.CommonUserDataFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver");
                }
            }
            catch (Exception _)
            {
                Product.CommonUserDataFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit Archiver");
                ErrorLogger.GetInstance()?.WriteError(Guid.Empty, "Product", "RetrieveProductConfigurationInformation", "CommonUserDataFolderPath is reset to product default", _.Message);
            }
        }

        /// <summary>
        /// Loads the general settings, saves them when their file is missing so the defaults reach
        /// disk, and then copies CommonArchiveFolderPath into CommonArchiveRepositoryFolderPath. On
        /// any exception, generalSettings is reset to a new default object while
        /// CommonArchiveRepositoryFolderPath keeps its previous value.
        /// </summary>
        public static void RetrieveProductGeneralSettingsInformation()
        {
            try
            {
                Product.generalSettings = GeneralSettings.Load();
                if (!GeneralSettings.DoesGeneralSettingsFileExist())
                {
                    Product.generalSettings.Save();
                }

                CommonArchiveRepositoryFolderPath = Product.generalSettings.CommonArchiveFolderPath;
            }
            catch (Exception _)
            {
                Product.generalSettings = new GeneralSettings();
                ErrorLogger.GetInstance()?.WriteError(Guid.Empty, "Product", "RetrieveProductGeneralSettingsInformation", "GeneralSettings is reset to product default", _.Message);
            }
        }

        /// <summary>
        /// Returns false when this process gets the exclusive lock file, after writing its process
        /// ID and the UTC time into it. Returns true when the lock cannot be taken or an exception
        /// occurs. The opened ExclusiveLockFile is kept in the static lockFile field, exposed as
        /// LockFile, and each call replaces that field.
        /// </summary>
        public static bool IsAnyOtherInstanceAvailable()
        {
            try
            {
                lockFile = new ExclusiveLockFile(LockFilePath);
                if (lockFile.OpenExclusive())
                {
                    // Lock contents: the process ID on the first line, the UTC time on the second.
                    lockFile.WriteText($"{Process.GetCurrentProcess().Id}\n{DateTime.UtcNow}");
                    return false;
                }
            }
            catch (Exception _)
            {
                ErrorLogger.GetInstance()?.WriteError(Guid.Empty, "Product", "IsAnyOtherInstanceAvailable", "Only one job is allowed at a time", _.Message);
            }
            return true;
        }

        public static void CommenceRestore()
        {
            Core.Archive.ArchiveRepository.CommenceJob("/Restore");
        }

        /// <summary>
        /// Starts as a default object, so GeneralSettings has a value before
        /// RetrieveProductGeneralSettingsInformation runs; that method and its catch block both
        /// replace it.
        /// </summary>
        internal static GeneralSettings generalSettings = new GeneralSettings();
        private static ExclusiveLockFile lockFile;
    }
}
