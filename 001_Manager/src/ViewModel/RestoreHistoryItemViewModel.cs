/*
 * Represents one restore-history entry built from a directory. Its display name and dates come
 * from the directory's creation time, its running state comes from a lock file inside it, and its
 * totals come from restore statistics loaded in the background. The constructor fills the time
 * fields and lock state synchronously, then starts ReadStatistics. ReadStatistics loads the
 * statistics for Path, copies the totals into string fields, and raises a change notification for
 * each. A failure in lock checking or statistics loading is logged and leaves the defaults in
 * place: false for the lock, and empty strings and zero for the totals.
 */
using Core;
using Core.Restore;
using Core.Utilities;
using Core.ViewModel;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Manager.Utilities;
using System.Windows.Threading;
using Core.Restore.Models;
using static Core.Restore.RestoreJobStatistics;

namespace Manager.ViewModel
{
    public sealed class RestoreHistoryItemViewModel : ActionItemViewModel
    {
        string totalSitesRestored = string.Empty;
        string totalListsRestored = string.Empty;
        string totalListItemsRestored = string.Empty;
        string totalErrors = string.Empty;
        string totalWarnings = string.Empty;
        string elapsedTime = string.Empty;
        long totalSizeRestored = 0;
        DateTime restoreDate;
        DateTime snapTimeValue;
        string historyItemDateName;
        string snapDateValue;
        string snapTimeText;
        bool isRestoreJobRun;
        bool showRestoreProgressBar;
        string pathValue, lockFilePath;
        int selectedIndex = -1;
        public ObservableCollection<string> _propertyCollection;
        public ObservableCollection<string> PropertyCollection { get { return _propertyCollection; } set { _propertyCollection = value; NotifyPropertyChanged("PropertyCollection"); } }
        public int FilterSelectedIndex { get { return selectedIndex; } set { selectedIndex = value; NotifyPropertyChanged("FilterSelectedIndex"); } }
        bool isRestoreLogViewer;
        public bool IsRestoreLogViewer { get { return isRestoreLogViewer; } set { isRestoreLogViewer = value; NotifyPropertyChanged("IsRestoreLogViewer"); } }

        public RestoreHistoryItemViewModel(DirectoryInfo dir) : base("RestoreHistoryItem")
        {
            // All three time values come from the directory's UTC creation time converted to local
            // time.
            snapTimeValue = dir.CreationTimeUtc.ToLocalTime();
            snapDateValue = dir.CreationTimeUtc.ToLocalTime().ToShortDateString();
            snapTimeText = dir.CreationTimeUtc.ToLocalTime().ToShortTimeString();
            // Name joins the culture-formatted short date and short time, and parsing it back
            // gives RestoreDate only to the precision those formats keep. With a typical short
            // time format, a folder created at 14:37:52 gets a RestoreDate of 14:37:00 that day;
            // if parsing fails, RestoreDate stays at DateTime's default value.
            historyItemDateName = snapDateValue + " " + snapTimeText;
            DateTime.TryParse(historyItemDateName, out restoreDate);
            pathValue = dir.FullName;
            // IsLocked reads the lock file once here, so IsRestoreJobRun and ShowProgressBar start
            // with the same value; afterwards they change only through their setters.
            lockFilePath = System.IO.Path.Combine(pathValue, "Detail~1.lock");
            isRestoreJobRun = IsLocked();
            showRestoreProgressBar = isRestoreJobRun;
            _propertyCollection = new ObservableCollection<string>();
            // Statistics load in the background, so the total properties keep their empty defaults
            // until the task ends, and a change notification is raised for them once they are set.
            ReadStatistics().ContinueWith(async (statsTask) =>
            {
                await statsTask;
            });
        }

        public DateTime SnapTime
        {
            get { return snapTimeValue; }
        }

        public string Name
        {
            get { return historyItemDateName; }
        }

        public string SnapDateString
        {
            get { return snapDateValue; }
        }

        public string SnapTimeString
        {
            get { return snapTimeText; }
        }

        public string Path
        {
            get { return pathValue; }
        }

        public string TotalSitesRestored
        {
            get { return totalSitesRestored; }
        }
        public string TotalListsRestored
        {
            get { return totalListsRestored; }
        }
        public string TotalListItemsRestored
        {
            get { return totalListItemsRestored; }
        }
        public string TotalErrors
        {
            get { return totalErrors; }
        }
        public string TotalWarnings
        {
            get { return totalWarnings; }
        }
        public string ElapsedTime
        {
            get { return elapsedTime; }
        }
        public long TotalSize
        {
            get { return totalSizeRestored; }
        }

        public DateTime RestoreDate
        {
            get { return restoreDate; }
        }
        public bool IsRestoreJobRun { get { return isRestoreJobRun; } set { isRestoreJobRun = value; NotifyPropertyChanged("IsRestoreJobRun"); } }

        public bool ShowProgressBar { get { return showRestoreProgressBar; } set { showRestoreProgressBar = value; NotifyPropertyChanged("ShowProgressBar"); } }
        /// <summary>
        /// Opens the lock file wrapper only to read its IsLocked flag and disposes it straight
        /// away. Any exception is logged and reported as not locked.
        /// </summary>
        public bool IsLocked()
        {
            try
            {
                using (var lockFile = new Core.Utilities.ExclusiveLockFile(lockFilePath))
                {
                    return lockFile.IsLocked;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveRepository", "IsLocked", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Runs the load on a thread-pool task. Lists and libraries are summed into one lists
        /// total, and list items and library items into one items total; for example, 3 lists and 2
        /// libraries show as "5". A null result leaves every total unchanged and raises no
        /// notification.
        /// </summary>
        private Task ReadStatistics()
        {
            return Task.Run(async () =>
            {
                try
                {
                    RestoreJobStatistics statsData = await RestoreJobStatistics.LoadProjectAsync(Path);

                    if (statsData != null)
                    {
                        totalSitesRestored = statsData.RestoreStatistics.TotalSitesRestored.ToString();
                        totalListsRestored = (statsData.RestoreStatistics.TotalListsRestored + statsData.RestoreStatistics.TotalLibrariesRestored).ToString();
                        totalListItemsRestored = (statsData.RestoreStatistics.TotalListItemsRestored + statsData.RestoreStatistics.TotalLibraryItemsRestored).ToString();
                        totalErrors = statsData.Errors.ToString();
                        totalWarnings = statsData.Warnings.ToString();
                        elapsedTime = statsData.ElapsedTime.ToString();
                        // TotalSize keeps the raw kilobyte count as a number, unlike the other
                        // totals, which are stored as strings.
                        totalSizeRestored = statsData.RestoreStatistics.TotalSizeRestoredInKB;
                        NotifyPropertyChanged("TotalSitesRestored");
                        NotifyPropertyChanged("TotalListsRestored");
                        NotifyPropertyChanged("TotalListItemsRestored");
                        NotifyPropertyChanged("TotalErrors");
                        NotifyPropertyChanged("TotalWarnings");
                        NotifyPropertyChanged("ElapsedTime");
                        NotifyPropertyChanged("TotalSize");
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "RestoreHistoryItemViewModel", "LoadHistory", ex.Message);
                }
            });
        }

    }
}
