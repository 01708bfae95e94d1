// Stand-in for the Windows Task Scheduler wrapper PelveraTaskScheduler: keeps scheduled tasks in a file in the user's data folder and runs nothing.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace PelveraTaskScheduler
{
    /// <summary>
    /// Tasks are kept as one XmlSerializer list in LocalApplicationData/TaskScheduler/Tasks.xml.
    /// Every call reads the whole file, and SaveSettings or DeleteTask rewrite it. Task names are
    /// matched case-insensitively.
    /// </summary>
    public enum ScheduleTaskRunType
    {
        Daily,
        Weekly,
        MonthlyByDay,
        MonthlyByWeek,
        OneTime,
        OnBoot,
        OnIdle,
        AtLogon,
        Boot,
        Once = OneTime,
        Monthly = MonthlyByDay,
        MonthlyDayOfWeek = MonthlyByWeek,
        AtSystemStartup = OnBoot
    }

    public class ScheduleTaskAction
    {
        public string ScheduleTaskRunnerAbsolutePath { get; set; }
        public string ScheduleTaskRunnerArguments { get; set; }
    }

    public class ScheduleTrigger
    {
        public bool EnableSchedule { get; set; }
        public ScheduleTaskRunType ScheduleRunType { get; set; }
        public DateTime StartDateTime { get; set; }
        public int DaysInterval { get; set; }
        public int WeeksInterval { get; set; }
        public string DaysOfMonth { get; set; }
        public string SelectedMonths { get; set; }
        public string SelectedWeekDays { get; set; }
        public string SelectedWeekParts { get; set; }
    }

    public class ScheduleTaskSettings
    {
        public string ScheduleTaskName { get; set; }
        public bool EnableSchedule { get; set; }
        public string UserName { get; set; }
        // Like the Windows scheduler, the stored task never gives its password back.
        [XmlIgnore]
        public string Password { get; set; }
        public bool RunOnlyWhenUserIsLoggedOn { get; set; }
        public bool RunHighestPrivileges { get; set; }
        public List<ScheduleTaskAction> Actions { get; set; }
        public List<ScheduleTrigger> Triggers { get; set; }

        private static string StoreFile => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler", "Tasks.xml");

        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(List<ScheduleTaskSettings>));

        private static List<ScheduleTaskSettings> ReadTasks()
        {
            if (!File.Exists(StoreFile))
                return new List<ScheduleTaskSettings>();
            using (var stream = File.OpenRead(StoreFile))
                return (List<ScheduleTaskSettings>)Serializer.Deserialize(stream);
        }

        private static void WriteTasks(List<ScheduleTaskSettings> tasks)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(StoreFile));
            using (var stream = File.Create(StoreFile))
                Serializer.Serialize(stream, tasks);
        }

        private static ScheduleTaskSettings Find(List<ScheduleTaskSettings> tasks, string taskName) =>
            tasks.FirstOrDefault(t => string.Equals(t.ScheduleTaskName, taskName, StringComparison.OrdinalIgnoreCase));

        public bool IsTaskExists(string taskName) => Find(ReadTasks(), taskName) != null;

        public ScheduleTaskSettings LoadScheduleSettings(string taskName) => Find(ReadTasks(), taskName);

        public bool SaveSettings(ref string errorMessage)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ScheduleTaskName))
                {
                    errorMessage = "The task name is empty.";
                    return false;
                }
                if (!RunOnlyWhenUserIsLoggedOn && string.IsNullOrEmpty(Password))
                {
                    errorMessage = "A password is needed to run the task when the user is not logged on.";
                    return false;
                }
                var tasks = ReadTasks();
                // With no task of that name, Find gives null and Remove(null) just returns false,
                // so a new task is appended; an existing one is dropped and its replacement goes
                // to the end.
                tasks.Remove(Find(tasks, ScheduleTaskName));
                tasks.Add(this);
                WriteTasks(tasks);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                return false;
            }
        }

        public bool DeleteTask(string taskName)
        {
            var tasks = ReadTasks();
            var task = Find(tasks, taskName);
            if (task == null)
                return false;
            tasks.Remove(task);
            WriteTasks(tasks);
            return true;
        }
    }
}
