/*
 * Fills a schedule editor's controls from a saved task schedule and keeps its detail panels in
 * step with the user's choices. On load it sets default values for the start date and the run-as
 * user. When the view model reports that a task with its Name already exists, it loads that task's
 * settings into a new settings object and hands them to LoadScheduleSettings. LoadScheduleSettings
 * sets the recurrence combo, interval, weekdays, months and start time from the first trigger.
 * Changing the combo then decides which detail panel is visible, and checkbox handlers enable or
 * disable the repeat and end-time controls. The interval number is written through the view
 * model's NumericUpDownVM rather than through a control on this view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Text.RegularExpressions;
using PelveraTaskScheduler;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for JobScheduleView.xaml
    /// </summary>
    public partial class JobScheduleView : UserControl
    {
        Dictionary<string, object> dictCtrls = new Dictionary<string, object>();
        List<string> lstDays = new List<string>();
        List<string> lstWeek = new List<string>();
        public JobScheduleView()
        {
            InitializeComponent();
        }

        #region I want to create a new schedule only

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // These defaults apply to a new schedule; for an existing task both the date and the
            // user are overwritten by LoadScheduleSettings below.
            this.dpStartDate.SelectedDate = DateTime.Now;
            this.Txtusr.Text = Environment.UserDomainName + "\\" + Environment.UserName;
            var dataContext = this.DataContext as Manager.ViewModel.JobScheduleViewModel;
            if (dataContext._scheduleSettings.IsTaskExists(dataContext.Name))
            {
                // Clearing the date first means an existing task shows only the start date taken
                // from its own trigger, not today's date.
                this.dpStartDate.SelectedDate = default;
                // A new ScheduleTaskSettings replaces the view model's instance before loading, so
                // the loaded values do not mix with whatever the old object held.
                dataContext._scheduleSettings = new PelveraTaskScheduler.ScheduleTaskSettings();
                var st = dataContext._scheduleSettings.LoadScheduleSettings(dataContext.Name);
                this.exSchSource.IsExpanded = true;
                this.cbSchEnable.IsChecked = true;
                LoadScheduleSettings(st);
            }
            else
            {
                this.cbSchEnable.IsChecked = false;
            }
        }

        /// <summary>
        /// this function is only to populate the UI controls witht the task schedule.
        /// </summary>
        internal void LoadScheduleSettings(ScheduleTaskSettings s)
        {
            try
            {
                if (s != null)
                {
                    var dataContext = this.DataContext as Manager.ViewModel.JobScheduleViewModel;
                    Txtusr.Text = s.UserName;
                    // Only the first trigger is read. If Triggers is empty, FirstOrDefault returns
                    // null and this line throws, so the catch logs the error and no further
                    // control is set.
                    this.dpStartDate.SelectedDate = Convert.ToDateTime(s.Triggers.FirstOrDefault().StartDateTime);
                    var schT = s.Triggers.FirstOrDefault();
                    if (s.RunOnlyWhenUserIsLoggedOn)
                    {
                        this.chkOnlyOnlgIn.IsChecked = true;
                    }
                    else
                    {
                        this.chkOnlyOnlgIn.IsChecked = false;
                    }


                    // A disabled chkRunHgh keeps its current state, so the stored privilege flag
                    // is applied only when the user could change it.
                    if (this.chkRunHgh.IsEnabled)
                    {
                        if (s.RunHighestPrivileges)
                        {
                            this.chkRunHgh.IsChecked = true;
                        }
                        else
                        {
                            this.chkRunHgh.IsChecked = false;
                        }
                    }

                    // SelectedIndex follows the combo order Daily, Weekly, Monthly, One time.
                    // Once and OnIdle map to One time, Boot maps to Weekly, and AtLogon selects
                    // nothing.
                    switch (schT.ScheduleRunType)
                    {
                        case ScheduleTaskRunType.Daily:
                            // Daily, Weekly and Monthly all put their interval into the same
                            // NumericUpDownVM value, so only the value for the loaded run type
                            // survives.
                            dataContext.NumericUpDownVM.NumValue = schT.DaysInterval;
                            this.cmbSchedule.SelectedIndex = 0;
                            break;
                        case ScheduleTaskRunType.Weekly:
                        case ScheduleTaskRunType.Boot:
                            this.cmbSchedule.SelectedIndex = 1;
                            dataContext.NumericUpDownVM.NumValue = schT.WeeksInterval;
                            string sDays = schT.SelectedWeekDays;
                            // The days are found by case-insensitive substring search, and boxes
                            // are only ever checked, never cleared. Example: "Monday | Friday"
                            // checks ckWMon and ckWFri and leaves the others as they were.
                            if (sDays.ToUpper().Contains("SUNDAY"))
                            {
                                this.ckWSun.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("MONDAY"))
                            {
                                this.ckWMon.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("TUESDAY"))
                            {
                                this.ckWTue.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("WEDNESDAY"))
                            {
                                this.ckWWed.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("THURSDAY"))
                            {
                                this.ckWThu.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("FRIDAY"))
                            {
                                this.ckWFri.IsChecked = true;
                            }
                            if (sDays.ToUpper().Contains("SATURDAY"))
                            {
                                this.ckWSat.IsChecked = true;
                            }
                            break;

                        case ScheduleTaskRunType.Monthly:
                            this.cmbSchedule.SelectedIndex = 2;
                            string tmpstr = schT.SelectedMonths.Trim();

                            // Example: " January | March " is trimmed to "January | March" and
                            // becomes "january,march"; the next line then removes any "|" left
                            // without surrounding spaces.
                            tmpstr = tmpstr.Replace(" | ", ",").ToLower();
                            tmpstr = tmpstr.Replace("|", "");
                            this.tbMnApp.Text = tmpstr.ToLower();
                            // After setting the text, these calls let the month box reformat its
                            // display and tick the months that the text names.
                            this.tbMnApp.FixUpTextDisplay();
                            this.tbMnApp.SetCheckBoxes();
                            this.Monthly1.IsChecked = true;
                            this.Monthly2.IsChecked = false;
                            // DaysOfMonth is converted to an integer for the interval box; a value
                            // that cannot be converted throws and is logged by the catch.
                            dataContext.NumericUpDownVM.NumValue = Convert.ToInt32(schT.DaysOfMonth);
                            break;
                        case ScheduleTaskRunType.MonthlyDayOfWeek:
                            this.cmbSchedule.SelectedIndex = 2;
                            string tmpstr1 = schT.SelectedMonths.Trim();
                            // In this branch only " | " separators are turned into commas; no
                            // other "|" is removed, and the month box is not told to refresh its
                            // display or check boxes.
                            tmpstr1 = tmpstr1.Replace(" | ", ",").ToLower();
                            this.tbMnApp.Text = tmpstr1.ToLower();
                            this.Monthly1.IsChecked = false;
                            this.Monthly2.IsChecked = true;
                            // Removing " | " joins multiple parts into one string; a single part
                            // such as "Second" is unchanged, so it can match a combo value by
                            // equality.
                            string wpart = schT.SelectedWeekParts.Replace(" | ", string.Empty);
                            string weekdays = schT.SelectedWeekDays.Replace(" | ", string.Empty);
                            this.cmbMonthlyWeekPart.SelectedValue = wpart;
                            this.cmbMonthlyWeekDay.SelectedValue = weekdays;
                            break;
                        case ScheduleTaskRunType.Once:
                        case ScheduleTaskRunType.OnIdle:
                            this.cmbSchedule.SelectedIndex = 3;
                            break;
                        case ScheduleTaskRunType.AtSystemStartup:
                            this.cmbSchedule.SelectedIndex = 4;
                            break;
                        case ScheduleTaskRunType.AtLogon:
                            break;
                    }
                    // The calendar's display date and the time picker both come from the same
                    // first-trigger start, so the date and time shown always agree.
                    dpStartDate.DisplayDate = Convert.ToDateTime(s.Triggers.FirstOrDefault().StartDateTime);
                    tmPck.Value = Convert.ToDateTime(s.Triggers.FirstOrDefault().StartDateTime);
                }
            }
            catch (Exception ex)
            {
                // Unlike the other handlers, which pass Guid.Empty, this log entry gets a new Guid
                // each time.
                ErrorLogger.GetLogger().WriteError(Guid.NewGuid(), "TaskScheduleView", "LoadScheduleSettings", ex.Message);
            }
        }

        #endregion I want to create a new schedule only

        #region Control events

        private void chkRepeat_Unchecked(object sender, RoutedEventArgs e)
        {
            // The five repeat-related controls are switched together by one chained assignment, so
            // they are always all on or all off.
            this.chkStopTask.IsEnabled = this.cmbRepeatEvery.IsEnabled = this.lblRecurDays.IsEnabled = this.lblRepeatFor.IsEnabled = this.cmbRepeatFor.IsEnabled = false;
        }

        private void chkRepeat_Checked(object sender, RoutedEventArgs e)
        {
            this.chkStopTask.IsEnabled = this.cmbRepeatEvery.IsEnabled = this.lblRecurDays.IsEnabled = this.lblRepeatFor.IsEnabled = this.cmbRepeatFor.IsEnabled = true;
        }

        private void cmbSchedule_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // SelectedItem is compared by reference with the named combo items. A selection
                // matching none of the four leaves every panel's visibility as it was.
                if (this.cmbSchedule.SelectedItem == this.Daily)
                {
                    this.DailyDetails.Visibility = Visibility.Visible;
                    this.WeeklyDetails.Visibility = Visibility.Hidden;
                    this.MonthlyDetails.Visibility = Visibility.Hidden;
                    // Only the Daily choice shows gridMonthlyRd and stFrq; every other choice
                    // hides them. Hidden rather than Collapsed keeps their layout space reserved.
                    this.gridMonthlyRd.Visibility = this.stFrq.Visibility = Visibility.Visible;
                }
                if (this.cmbSchedule.SelectedItem == this.Weekly)
                {
                    this.DailyDetails.Visibility = Visibility.Hidden;
                    this.WeeklyDetails.Visibility = Visibility.Visible;
                    this.MonthlyDetails.Visibility = Visibility.Hidden;
                    this.gridMonthlyRd.Visibility = this.stFrq.Visibility = Visibility.Hidden;
                }
                if (this.cmbSchedule.SelectedItem == this.Monthly)
                {
                    this.MonthlyDetails.Visibility = Visibility.Visible;
                    this.WeeklyDetails.Visibility = Visibility.Hidden;
                    this.DailyDetails.Visibility = Visibility.Hidden;
                    this.gridMonthlyRd.Visibility = this.stFrq.Visibility = Visibility.Hidden;
                }
                if (this.cmbSchedule.SelectedItem == this.Onetime)
                {
                    this.DailyDetails.Visibility = Visibility.Hidden;
                    this.WeeklyDetails.Visibility = Visibility.Hidden;
                    this.MonthlyDetails.Visibility = Visibility.Hidden;
                    this.gridMonthlyRd.Visibility = this.stFrq.Visibility = Visibility.Hidden;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "TaskScheduleView", "cmbSchedule_SelectionChanged", ex.Message);
            }
        }

        #endregion Control events

        #region Text box only allows numbers and date separators

        private void txtPreview_TextInput(object sender, TextCompositionEventArgs e)
        {
            // Setting Handled to true drops the typed text, so only allowed characters reach the
            // box.
            e.Handled = !IsTextAllowed(e.Text);
        }

        private bool IsTextAllowed(string text)
        {
            // The pattern matches any run of characters other than digits, "/" and "-". Example:
            // "12/05" has no match and is allowed, while "a" or "." matches and is rejected.
            Regex regex = new Regex("[^0-9/-]+");
            return !regex.IsMatch(text);
        }

        #endregion Text box only allows numbers and date separators

        private void cbxHasEnd_Click(object sender, RoutedEventArgs e)
        {

        }

        private void cbEndingTime_Checked(object sender, RoutedEventArgs e)
        {
            // The end-time control is usable only while its checkbox is checked, and the Unchecked
            // handler disables it again.
            this.DwEnd.IsEnabled = true;
        }

        private void cbEndingTime_Unchecked(object sender, RoutedEventArgs e)
        {
            this.DwEnd.IsEnabled = false;
        }
    }
}
