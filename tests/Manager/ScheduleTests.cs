using System;
using System.Collections.Generic;
using PelveraTaskScheduler;
using Xunit;

namespace Tests.Manager
{
    // The schedule screen's task (JobScheduleViewModel.SaveScheduleSettings builds it this way), as the
    // archive job program looks it up by the repository's name.
    public class ScheduleTests
    {
        [Fact]
        public void ASavedScheduleIsFoundByItsNameUntilDeleted()
        {
            string name = "schedule-" + Guid.NewGuid().ToString("N");
            var settings = new ScheduleTaskSettings
            {
                EnableSchedule = true,
                ScheduleTaskName = name,
                RunOnlyWhenUserIsLoggedOn = true,
                Actions = new List<ScheduleTaskAction> { new ScheduleTaskAction { ScheduleTaskRunnerAbsolutePath = "Core.exe", ScheduleTaskRunnerArguments = "\"" + name + "\"" } },
                Triggers = new List<ScheduleTrigger> { new ScheduleTrigger { EnableSchedule = true, ScheduleRunType = ScheduleTaskRunType.Weekly, WeeksInterval = 1, SelectedWeekDays = "MONDAY | FRIDAY", StartDateTime = new DateTime(2030, 1, 7, 14, 30, 0) } }
            };
            string message = string.Empty;

            Assert.True(settings.SaveSettings(ref message), message);
            Assert.True(new ScheduleTaskSettings().IsTaskExists(name));
            ScheduleTrigger trigger = new ScheduleTaskSettings().LoadScheduleSettings(name).Triggers[0];
            Assert.Equal(ScheduleTaskRunType.Weekly, trigger.ScheduleRunType);
            Assert.Equal("MONDAY | FRIDAY", trigger.SelectedWeekDays);

            Assert.True(new ScheduleTaskSettings().DeleteTask(name));
            Assert.False(new ScheduleTaskSettings().IsTaskExists(name));
        }
    }
}
