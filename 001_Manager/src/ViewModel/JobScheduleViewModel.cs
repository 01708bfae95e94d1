/*
 * Backs a dialog that turns the user's schedule choices into a Windows Task Scheduler task, which
 * runs Core.exe from the running program's folder and passes the task name as its argument. The
 * view binds to the checkbox, combobox, date, time and numeric properties. JobSaveCommand runs
 * SaveJobAsync, which validates them, deletes any task with the same name and has the owning page
 * view model save its own settings. It then builds a fresh ScheduleTaskSettings with one action
 * and a new trigger and saves it. The password travels on _scheduleSettings from
 * SetPasswordCommand to a later save, filled from SessionState.Key by ShowCredentialDialog.
 * Failures are either logged through ErrorLogger or shown with NotificationBoxHelper.
 */
using Core.ViewModel;
using Manager.Utilities;
using Manager.View;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Pelvera.SharePoint.Core.Extensions;
using PelveraTaskScheduler;

namespace Manager.ViewModel
{
    /// <summary>
    /// Sets the settings in Windows Task Scheduler.
    /// </summary>
    public class JobScheduleViewModel : ViewModelBase
    {
        #region Fields
        /// <summary>
        /// State shared by the whole save. IsTaskAvailable and DeleteTask use it,
        /// ShowCredentialDialog stores the password on it, and SaveScheduleSettings replaces it
        /// with a new instance that keeps only that password.
        /// </summary>
        internal ScheduleTaskSettings _scheduleSettings = new ScheduleTaskSettings();
        /// <summary>
        /// Only one of these two owners is set, by the matching constructor;
        /// SaveArchiveOrRestoreSettings checks _repoViewModel first and ignores this one when both
        /// are set.
        /// </summary>
        private RestoreHomePageViewModel _restoreHomePageViewModel = null;
        private RepositoryPageViewModel _repoViewModel = null;
        private bool _isSundayCheckBoxChecked;
        private bool _isMondayCheckBoxChecked;
        private bool _onRadioButtonIsChecked;
        private bool _isTuesdayCheckBoxChecked;
        private bool _isWednesdayCheckBoxChecked;
        private bool _isThursdayCheckBoxChecked;
        private bool _isFridayCheckBoxChecked;
        private bool _isSaturdayCheckBoxChecked;
        private bool _runOnlyUserLoggedOnIsChecked;
        /// <summary>
        /// Starts true, so a monthly schedule defaults to the day-of-month form, which makes
        /// EnableScheduleTrigger build a MonthlyByDay trigger.
        /// </summary>
        private bool _isDaysRadioButtonChecked = true;
        /// <summary>
        /// Starts true, so SaveScheduleSettings copies IshighPrivilegeChecked into
        /// RunHighestPrivileges unless the view turns this off.
        /// </summary>
        private bool _ishighPrivilegeEnabled = true;
        private string _errorText;
        private bool _ishighPrivilegeChecked;
        private string _name = string.Empty;
        private string _runAs = string.Empty;
        private string _schedulteTypeText = string.Empty;
        private NumericUpDownViewModel _numericUpDown = new NumericUpDownViewModel();
        /// <summary>
        /// Both pickers start at construction time. EnableScheduleTrigger takes only the day from
        /// _selectedDate and only the hours and minutes from _selectedTime.
        /// </summary>
        private DateTime _selectedDate = DateTime.Now;
        private DateTime _selectedTime = DateTime.Now;
        /// <summary>
        /// Keys and values are the same month names, with "Select All" first; LoadComboBoxItems
        /// fills it.
        /// </summary>
        private Dictionary<string, object> _monthCollections = new Dictionary<string, object>();
        private System.Collections.ObjectModel.ObservableCollection<string> _daysCollections = new System.Collections.ObjectModel.ObservableCollection<string>();
        private System.Collections.ObjectModel.ObservableCollection<string> _weekCollections = new System.Collections.ObjectModel.ObservableCollection<string>();
        private Dictionary<string, object> _multiSelectComboboxSelectedItems = new Dictionary<string, object>();
        private System.Windows.Visibility _passwordErrorPanelVisibility;
        private System.Windows.Visibility _errorVisibility;
        private string _passwordErrorMessage = string.Empty;
        private string _monthComboBoxText = string.Empty;
        private string _onComboBoxText = string.Empty;
        private string _onDayComboBoxText = string.Empty;
        private double _settingLabelOpacity;
        private int _scheduleTypeComboBoxIndex;
        #endregion

        #region Constructors

        public JobScheduleViewModel()
        {
            // Every constructor chains here, so the three lists are filled exactly once per
            // instance.
            LoadComboBoxItems();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="JobScheduleViewModel"/> class.
        /// </summary>
        public JobScheduleViewModel(RepositoryPageViewModel repoViewModel) : this()
        {
            // Used by SaveArchiveOrRestoreSettings to save the repository page's settings before
            // the task is written.
            _repoViewModel = repoViewModel;
        }

        public JobScheduleViewModel(RestoreHomePageViewModel restoreHomePageViewModel) : this()
        {
            // Used by SaveArchiveOrRestoreSettings only when no repository page view model was
            // given.
            _restoreHomePageViewModel = restoreHomePageViewModel;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets or sets whether the Sunday checkbox of weekly type is checked.
        /// </summary>
        public bool IsSundayCheckBoxChecked
        {
            get { return _isSundayCheckBoxChecked; }
            set
            {
                _isSundayCheckBoxChecked = value;
                OnPropertyChanged("IsSundayCheckBoxChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Monday checkbox of weekly type is checked.
        /// </summary>
        public bool IsMondayCheckBoxChecked
        {
            get { return _isMondayCheckBoxChecked; }
            set
            {
                _isMondayCheckBoxChecked = value;
                OnPropertyChanged("IsMondayCheckBoxChecked");
            }
        }

        /// <summary>
        ///   Gets or sets whether the Radio button of monthly type is checked.
        /// </summary>
        public bool OnRadioButtonIsChecked
        {
            get { return _onRadioButtonIsChecked; }
            set
            {
                _onRadioButtonIsChecked = value;
                OnPropertyChanged("OnRadioButtonIsChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Tuesday checkbox of weekly type is checked.
        /// </summary>
        public bool IsTuesdayCheckBoxChecked
        {
            get { return _isTuesdayCheckBoxChecked; }
            set
            {
                _isTuesdayCheckBoxChecked = value;
                OnPropertyChanged("IsTuesdayCheckBoxChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Wednesday checkbox of weekly type is checked.
        /// </summary>
        public bool IsWednesdayCheckBoxChecked
        {
            get { return _isWednesdayCheckBoxChecked; }
            set
            {
                _isWednesdayCheckBoxChecked = value;
                OnPropertyChanged("IsWednesdayCheckBoxChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Thursday checkbox of weekly type is checked.
        /// </summary>
        public bool IsThursdayCheckBoxChecked
        {
            get { return _isThursdayCheckBoxChecked; }
            set
            {
                _isThursdayCheckBoxChecked = value;
                OnPropertyChanged("IsThursdayCheckBoxChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Friday checkbox of weekly type is checked.
        /// </summary>
        public bool IsFridayCheckBoxChecked
        {
            get { return _isFridayCheckBoxChecked; }
            set
            {
                _isFridayCheckBoxChecked = value;
                OnPropertyChanged("IsFridayCheckBoxChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Saturday checkbox of weekly type is checked.
        /// </summary>
        public bool IsSaturdayCheckBoxChecked
        {
            get { return _isSaturdayCheckBoxChecked; }
            set
            {
                _isSaturdayCheckBoxChecked = value;
                OnPropertyChanged("IsSaturdayCheckBoxChecked");
            }
        }
        /// <summary>
        /// Gets or sets whether the run only user logged on checkbox is checked.
        /// </summary>
        public bool RunOnlyUserLoggedOnIsChecked
        {
            get { return _runOnlyUserLoggedOnIsChecked; }
            set
            {
                _runOnlyUserLoggedOnIsChecked = value;
                OnPropertyChanged("RunOnlyUserLoggedOnIsChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Day Radio button of monthly type is checked.
        /// </summary>
        public bool IsDaysRadioButtonChecked
        {
            get { return _isDaysRadioButtonChecked; }
            set
            {
                _isDaysRadioButtonChecked = value;
                OnPropertyChanged("IsDaysRadioButtonChecked");
            }
        }

        /// <summary>
        /// Gets or sets whether the Highest privilege group box is enabled.
        /// </summary>
        public bool IshighPrivilegeEnabled
        {
            get { return _ishighPrivilegeEnabled; }
            set
            {
                _ishighPrivilegeEnabled = value;
                OnPropertyChanged("IshighPrivilegeEnabled");
            }
        }

        /// <summary>
        /// Gets or sets error text of task schedule dialog.
        /// </summary>
        public string ErrorText
        {
            get { return _errorText; }
            set
            {
                _errorText = value;
                OnPropertyChanged("ErrorText");
            }
        }

        /// <summary>
        /// Gets or sets whether the Run task with highest privileges checkbox is checked.
        /// </summary>
        public bool IshighPrivilegeChecked
        {
            get { return _ishighPrivilegeChecked; }
            set
            {
                _ishighPrivilegeChecked = value;
                OnPropertyChanged("IshighPrivilegeChecked");
            }
        }

        /// <summary>
        /// Gets or sets text of Name textbox.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set
            {
                _name = value;
                OnPropertyChanged("Name");
            }
        }

        /// <summary>
        /// Gets or sets text of Run as textbox.
        /// </summary>
        public string RunAsText
        {
            get { return _runAs; }
            set
            {
                _runAs = value;
                OnPropertyChanged("RunAsText");
            }
        }

        /// <summary>
        /// Gets or sets text of Schedule type combobox.
        /// </summary>
        public string ScheduleTypeText
        {
            get { return _schedulteTypeText; }
            set
            {
                _schedulteTypeText = value;
                OnPropertyChanged("ScheduleTypeText");
            }

        }

        /// <summary>
        /// Gets or sets numeric control view model.
        /// </summary>
        public NumericUpDownViewModel NumericUpDownVM
        {
            get { return _numericUpDown; }
            // Unlike the other setters this raises no change notification, so bindings that
            // already read the old instance keep using it if it is replaced.
            set { _numericUpDown = value; }
        }

        /// <summary>
        /// Gets or sets SelectedDate of DatePicker.
        /// </summary>
        public DateTime SelectedDate
        {
            get { return _selectedDate; }
            set
            {
                _selectedDate = value;
                OnPropertyChanged("SelectedDate");
            }
        }

        /// <summary>
        /// Gets or sets SelectedTime of TimePicker.
        /// </summary>
        public DateTime SelectedTime
        {
            get { return _selectedTime; }
            set
            {
                _selectedTime = value;
                OnPropertyChanged("SelectedTime");
            }
        }

        /// <summary>
        /// Gets or sets Collections of Month combobox.
        /// </summary>
        public Dictionary<string, object> MonthCollections
        {
            get { return _monthCollections; }
            set
            {
                _monthCollections = value;
                OnPropertyChanged("MonthCollections");
            }
        }

        /// <summary>
        /// Gets or sets Collections of Days combobox.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<string> DaysCollections
        {
            get { return _daysCollections; }
            set
            {
                _daysCollections = value;
                OnPropertyChanged("DaysCollections");
            }
        }

        /// <summary>
        /// Gets or sets Collections of Week combobox.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<string> WeekCollections
        {
            get { return _weekCollections; }
            set
            {
                _weekCollections = value;
                OnPropertyChanged("WeekCollections");
            }
        }

        /// <summary>
        /// Gets or sets SelectedItems of multiselect combobox.
        /// </summary>
        public Dictionary<string, object> MultiSelectComboboxSelectedItems
        {
            get { return _multiSelectComboboxSelectedItems; }
            set
            {
                _multiSelectComboboxSelectedItems = value;
                OnPropertyChanged("MultiSelectComboboxSelectedItems");
            }
        }

        /// <summary>
        /// Gets or sets Visibility of PasswordError panel.
        /// </summary>
        public Visibility PasswordErrorPanelVisibility
        {
            get { return _passwordErrorPanelVisibility; }
            set
            {
                _passwordErrorPanelVisibility = value;
                OnPropertyChanged("PasswordErrorPanelVisibility");
            }
        }

        /// <summary>
        /// Gets or sets Visibility of ErrorMessage panel.
        /// </summary>
        public Visibility ErrorVisibility
        {
            get { return _errorVisibility; }
            set
            {
                _errorVisibility = value;
                OnPropertyChanged("ErrorVisibility");
            }
        }

        /// <summary>
        /// Gets or sets PasswordEror text of Password dialog.
        /// </summary>
        public string PasswordErrorMessage
        {
            get { return _passwordErrorMessage; }
            set
            {
                _passwordErrorMessage = value;
                OnPropertyChanged("PasswordErrorMessage");
            }
        }

        /// <summary>
        /// Gets or sets text of Month combobox.
        /// </summary>
        public string MonthComboBoxText
        {
            get { return _monthComboBoxText; }
            set
            {
                _monthComboBoxText = value;
                OnPropertyChanged("MonthComboBoxText");
            }
        }

        /// <summary>
        /// Gets or sets text of periods seleced in OnItems combobox.
        /// </summary>
        public string OnComboBoxText
        {
            get { return _onComboBoxText; }
            set
            {
                _onComboBoxText = value;
                OnPropertyChanged("OnComboBoxText");
            }
        }

        /// <summary>
        /// Gets or sets text of Days seleced in OnDayItems combobox.
        /// </summary>
        public string OnDayComboBoxText
        {
            get { return _onDayComboBoxText; }
            set
            {
                _onDayComboBoxText = value;
                OnPropertyChanged("OnDayComboBoxText");
            }
        }

        /// <summary>
        /// Gets or sets Opacity for FlagSettingsLabel.
        /// </summary>
        public double FlagSettingLabelOpacity
        {
            get { return _settingLabelOpacity; }
            set
            {
                _settingLabelOpacity = value;
                OnPropertyChanged("FlagSettingLabelOpacity");
            }
        }

        /// <summary>
        /// Gets or sets selected index of Schedule type combobox.
        /// </summary>
        public int ScheduleTypeIndex
        {
            get { return _scheduleTypeComboBoxIndex; }
            set
            {
                // EnableScheduleTrigger compares this index with integer casts of
                // ScheduleTaskRunType members, so the combobox order must match those enum values.
                _scheduleTypeComboBoxIndex = value;
                OnPropertyChanged("ScheduleTypeIndex");
            }
        }
        #endregion
        #region Private methods
        /// <summary>
        /// Load month, days and week combobox items.
        /// </summary>
        internal void LoadComboBoxItems()
        {
            // Dictionary.Add throws ArgumentException for a key that is already present, so
            // calling LoadComboBoxItems a second time on the same instance fails at this first
            // line.
            MonthCollections.Add("Select All", "Select All");
            MonthCollections.Add("January", "January");
            MonthCollections.Add("February", "February");
            MonthCollections.Add("March", "March");
            MonthCollections.Add("April", "April");
            MonthCollections.Add("May", "May");
            MonthCollections.Add("June", "June");
            MonthCollections.Add("July", "July");
            MonthCollections.Add("August", "August");
            MonthCollections.Add("September", "September");
            MonthCollections.Add("October", "October");
            MonthCollections.Add("November", "November");
            MonthCollections.Add("December", "December");
            // Days are listed from Monday here, while EnableScheduleTrigger reads the weekly
            // checkboxes starting with Sunday.
            DaysCollections.Add("Monday");
            DaysCollections.Add("Tuesday");
            DaysCollections.Add("Wednesday");
            DaysCollections.Add("Thursday");
            DaysCollections.Add("Friday");
            DaysCollections.Add("Saturday");
            DaysCollections.Add("Sunday");
            // Week parts for the "On" form of a monthly schedule; the text picked from these
            // reaches SelectedWeekParts unchanged.
            WeekCollections.Add("First");
            WeekCollections.Add("Second");
            WeekCollections.Add("Third");
            WeekCollections.Add("Fourth");
            WeekCollections.Add("Last");
        }
        #endregion

        #region Commands

        private ICommand _jobSaveCommand;
        public ICommand JobSaveCommand
        {
            get
            {
                // Created once and cached. A null command parameter does nothing, so the view must
                // pass some value to trigger a save.
                return _jobSaveCommand ?? (_jobSaveCommand = new RelayCommand(async obj => {
                    if (obj != null)
                        await SaveJobAsync();
                }));
            }
        }
        private ICommand _setPasswordCommand;
        public ICommand SetPasswordCommand
        {
            get
            {
                // Lets the user enter the task password before saving. It is kept on
                // _scheduleSettings and carried over when SaveScheduleSettings rebuilds the
                // settings.
                return _setPasswordCommand ?? (_setPasswordCommand = new RelayCommand(obj =>
                {
                    if (obj != null)
                        ShowCredentialDialog();
                }));
            }
        }
        private ICommand _runHighestPrivilegeCommand;
        public ICommand RunHighestPrivilegeCommand
        {
            get
            {
                return _runHighestPrivilegeCommand ?? (_runHighestPrivilegeCommand = new RelayCommand(obj =>
                {
                    if (obj != null)
                    {
                        // Cleared first, so an earlier UAC message goes away once the box is
                        // unchecked or the process is elevated.
                        ErrorText = string.Empty;
                        if (IshighPrivilegeChecked == true)
                        {
                            // The settings label is drawn at full opacity while the box is checked
                            // and dimmed to 0.5 otherwise.
                            FlagSettingLabelOpacity = 1;
                        }
                        else
                            FlagSettingLabelOpacity = 0.5;

                        // Highest privileges require the application to run as administrator.
                        if (!CheckLoggedInUserIsAdministrator())
                        {
                            // Only a message is set; the checkbox stays checked, and
                            // SaveScheduleSettings still copies its state into
                            // RunHighestPrivileges.
                            if (IshighPrivilegeChecked)
                                ErrorText = "The current computer is enabled with User Account Control (UAC). Ensure you have launched the application with elevated privileges.";
                        }
                    }
                }));
            }
            
        }

        /// <summary>
        /// Checks user is logged in as administrator
        /// </summary>
        /// <returns></returns>
        private bool CheckLoggedInUserIsAdministrator()
        {
            try
            {
                // Under UAC a process that was not started elevated runs with a filtered token, so
                // IsInRole(Administrator) returns false even for an administrator account.
                return (new System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent()))
                    .IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator);
            }
            catch (Exception ex)
            {
                // Any failure to read the current identity is logged and counts as not
                // administrator.
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "IsAdministrator", new string[] { ex.Message });
                return false;
            }
        }
        /// <summary>
        /// Save the task settings in Windows Task Scheduler.
        /// </summary>
        /// <returns></returns>
        private async Task SaveJobAsync()
        {
            try
            {
                string errorMessage = string.Empty;
                // A failed validation leaves its message in ErrorText, which the else branch below
                // shows.
                if (ValidateScheduleSettingsAsync())
                {
                    // IsTaskAvailable returns an already completed task, so this await does not
                    // yield.
                    if (await IsTaskAvailable(Name))
                    {
                        // Deleting first lets a task with the same name be replaced. This runs on
                        // the instance that SaveScheduleSettings discards next.
                        _scheduleSettings.DeleteTask(Name);
                    }
                    //Save Archive/Restore settings.
                    SaveArchiveOrRestoreSettings();
                    //Set schedule task settings.
                    if (SaveScheduleSettings(ref errorMessage))
                    {
                        string msg = string.Empty;
                        // SaveSettings writes the rebuilt settings; on failure, msg carries its
                        // error text into the notification.
                        if (_scheduleSettings.SaveSettings(ref msg))
                        {
                            NotificationBoxHelper.OpenPopup("Scheduled", 1);
                        }
                        else
                        {
                            NotificationBoxHelper.OpenNotification(msg, "Schedule Error");
                        }
                    }
                    else
                    {
                        // When SaveScheduleSettings returns false without filling errMsg, a
                        // generic text is shown instead.
                        if (string.IsNullOrWhiteSpace(errorMessage))
                            errorMessage = "Failed to save schedule settings. Try again.";
                        NotificationBoxHelper.OpenNotification(errorMessage, "Schedule Error");
                        // Returning here skips the ErrorVisibility update below.
                        return;
                    }
                    // Reached after the task save whether SaveSettings succeeded or failed.
                    ErrorVisibility = Visibility.Collapsed;
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(ErrorText))
                        NotificationBoxHelper.OpenNotification(ErrorText, "Schedule Error");
                }
            }
            catch (Exception ex)
            {
                // Exceptions are only logged; this path shows the user no notification.
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "SaveJob", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Save Archive/Restore settings.
        /// </summary>
        private void SaveArchiveOrRestoreSettings()
        {
            try
            {
                // Runs the owner's SaveSettingsCommand synchronously with a null parameter, and
                // with neither owner set nothing is saved. A failure here is logged and does not
                // stop the task from being saved.
                if (_repoViewModel != null)
                    _repoViewModel.SaveSettingsCommand.Execute(null);
                else if (_restoreHomePageViewModel != null)
                    _restoreHomePageViewModel.SaveSettingsCommand.Execute(null);
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "SaveArchiveOrRestoreSettings", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Save schedule task settings including task password, triggers.
        /// </summary>
        /// <returns></returns>
        private bool SaveScheduleSettings(ref string errMsg)
        {
            // The result becomes EnableScheduleTrigger's return value, or stays true if an
            // exception is thrown before that call.
            bool flag = true;
            try
            {
                if (_scheduleSettings != null)
                {
                    // Only the password survives the rebuild; every other setting comes from the
                    // dialog properties below, so each save starts from a clean instance.
                    string password = _scheduleSettings.Password;
                    _scheduleSettings = new ScheduleTaskSettings();
                    _scheduleSettings.Password = password;
                    _scheduleSettings.EnableSchedule = true;

                    if (RunOnlyUserLoggedOnIsChecked == false)
                    {
                        // A null, empty, whitespace-only or "." password opens the credential
                        // dialog when the task may run without a logged-on user. Whatever the
                        // dialog leaves in SessionState.Key becomes the password.
                        if (string.IsNullOrEmpty(_scheduleSettings.Password) ||
                            _scheduleSettings.Password.Trim() == "." ||
                            _scheduleSettings.Password.Trim().Equals(string.Empty))
                        {
                            ShowCredentialDialog();
                            flag = true;
                        }else
                        {
                            flag = true;
                        }
                    }

                    _scheduleSettings.ScheduleTaskName = Name;

                    // The action's executable path is Core.exe in the same folder as the running
                    // executable, so the two must sit side by side.
                    string taskRunnerPath = System.IO.Path.Combine(
                        System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName),
                        "Core.exe");

                    // The task name, passed through DoubleQuoted, is the whole argument string of
                    // the action.
                    string taskRunnerArguments = Name.DoubleQuoted();

                    List<ScheduleTaskAction> scheduleTaskActions = new List<ScheduleTaskAction>();
                    ScheduleTaskAction scheduleTaskAction1 = new ScheduleTaskAction();
                    scheduleTaskAction1.ScheduleTaskRunnerAbsolutePath = taskRunnerPath;
                    scheduleTaskAction1.ScheduleTaskRunnerArguments = taskRunnerArguments;
                    scheduleTaskActions.Add(scheduleTaskAction1);
                    _scheduleSettings.Actions = scheduleTaskActions;

                    // Running only when the user is logged on clears the stored credentials, so no
                    // password is saved with the task.
                    if (RunOnlyUserLoggedOnIsChecked == true)
                    {
                        _scheduleSettings.UserName = null;
                        _scheduleSettings.Password = null;
                        _scheduleSettings.RunOnlyWhenUserIsLoggedOn = true;
                    }
                    else
                        _scheduleSettings.RunOnlyWhenUserIsLoggedOn = false;

                    // This runs after the clear above, so a non-empty RunAsText sets UserName in
                    // both modes; with run-only-when-logged-on the password still stays null.
                    if (!string.IsNullOrEmpty(RunAsText))
                    {
                        _scheduleSettings.UserName = RunAsText;
                    }

                    // When the privilege group is disabled, RunHighestPrivileges keeps whatever a
                    // new ScheduleTaskSettings starts with.
                    if (_ishighPrivilegeEnabled)
                    {
                        if (IshighPrivilegeChecked == true)
                        {
                            _scheduleSettings.RunHighestPrivileges = true;
                        }
                        else
                        {
                            _scheduleSettings.RunHighestPrivileges = false;
                        }
                    }

                    // Adds the trigger to the rebuilt settings; its return value becomes this
                    // method's result.
                    flag = EnableScheduleTrigger(ref errMsg);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "SaveScheduleSettings", new string[] { ex.Message });
            }
            return flag;
        }

        /// <summary>
        /// To add new trigger schedule task settings.
        /// </summary>
        /// <returns></returns>
        private bool EnableScheduleTrigger(ref string errMsg)
        {
            bool flag = true;
            var commaSeperatedSelectedWeekDays = string.Empty;
            // A single trigger is built per save; the switches below fill its type, interval, days
            // and start time from the dialog properties.
            ScheduleTrigger scheduleTrigger = new ScheduleTrigger();

            //Set schedule trigger settings.
            scheduleTrigger.EnableSchedule = true;
            // Keeps only the calendar day; the second .Date has no further effect.
            var selecteddate = SelectedDate.Date.Date;
            var scheduleTime = SelectedTime.ToString("HH:mm");
            // Joins the short date with "HH:mm" and parses the result in the current culture, so a
            // time of 14:05:37 gives the selected day at 14:05:00. This line runs before the try,
            // so a parse failure goes to SaveScheduleSettings' handler.
            var masterDateTime = System.Convert.ToDateTime($"{selecteddate.ToShortDateString()} {scheduleTime}");

            try
            {
                // The match is case-sensitive; any other text, including a different casing,
                // leaves ScheduleRunType unset on the trigger.
                switch (ScheduleTypeText)
                {
                    case "Daily":
                        {
                            //Daily
                            scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.Daily;
                            // NumValue is used as is; validation has already rejected 0 for Daily.
                            scheduleTrigger.DaysInterval = NumericUpDownVM.NumValue;
                            break;
                        }
                    case "Weekly":
                        {
                            //Weekly
                            scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.Weekly;
                            //Recur every week.
                            if (NumericUpDownVM.NumValue == 0)
                                NumericUpDownVM.NumValue = 1;
                            // A zero value is raised to 1 just above, which also updates the
                            // numeric box, so a zero interval never reaches the trigger.
                            scheduleTrigger.WeeksInterval = Convert.ToInt32(NumericUpDownVM.NumValue);

                            commaSeperatedSelectedWeekDays = string.Empty;
                            // Builds the days in Sunday-to-Saturday order, joined by " | ", then
                            // upper-cases them, so Sunday and Wednesday give "SUNDAY | WEDNESDAY".
                            // The separator is added only when the string already holds a day.
                            commaSeperatedSelectedWeekDays = IsSundayCheckBoxChecked ? "Sunday" : "";
                            commaSeperatedSelectedWeekDays += IsMondayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Monday" : "";
                            commaSeperatedSelectedWeekDays += IsTuesdayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Tuesday" : "";
                            commaSeperatedSelectedWeekDays += IsWednesdayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Wednesday" : "";
                            commaSeperatedSelectedWeekDays += IsThursdayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Thursday" : "";
                            commaSeperatedSelectedWeekDays += IsFridayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Friday" : "";
                            commaSeperatedSelectedWeekDays += IsSaturdayCheckBoxChecked ? (commaSeperatedSelectedWeekDays != string.Empty ? " | " : "") + "Saturday" : "";
                            scheduleTrigger.SelectedWeekDays = commaSeperatedSelectedWeekDays.ToUpper();

                            break;
                        }
                    case "Monthly":
                        {
                            //Monthly
                            //Set start date and month.
                            string monthText = string.Empty;

                            // Month names come from the multiselect text as comma-separated
                            // entries. Each one is followed by "|", the whole string is
                            // upper-cased and the last "|" cut off, so "January,March" becomes
                            // "JANUARY|MARCH". Entries are not trimmed, so "January, March" gives
                            // "JANUARY| MARCH".
                            if (!string.IsNullOrWhiteSpace(MonthComboBoxText))
                            {
                                //Set months.
                                string[] monthTextArray = MonthComboBoxText.Split(new char[] { ',' });

                                if (monthTextArray.Count() > 0)
                                {
                                    foreach (var month in monthTextArray)
                                    {
                                        monthText += $"{month}|";
                                    }
                                    monthText = monthText.ToUpper();
                                }

                                if ((monthText.Length > 0) && monthText.Contains('|'))
                                {
                                    monthText = monthText.Substring(0, monthText.Length - 1);
                                }

                            }
                            // Empty when MonthComboBoxText is blank, which validation already
                            // rejects for Monthly.
                            scheduleTrigger.SelectedMonths = monthText;

                            if (IsDaysRadioButtonChecked)
                            {
                                //Run the task on the given day of the selected months.
                                scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.MonthlyByDay;
                                // Uses the same zero-to-one rule as weekly; the day number is
                                // stored as text, so 15 becomes "15".
                                if (NumericUpDownVM.NumValue == 0)
                                    NumericUpDownVM.NumValue = 1;
                                scheduleTrigger.DaysOfMonth = $"{NumericUpDownVM.NumValue}";
                            }
                            else
                            {
                                //The selected days of month.
                                scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.MonthlyByWeek;
                                // Both texts go to the trigger unchanged, in whatever format the
                                // "On" comboboxes produce.
                                scheduleTrigger.SelectedWeekParts = OnComboBoxText;
                                scheduleTrigger.SelectedWeekDays = OnDayComboBoxText;
                            }
                            break;
                        }
                    case "Once":
                        {
                            //Once
                            scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.OneTime;
                            // A one-time run takes the full combined date and time as its start.
                            scheduleTrigger.StartDateTime = masterDateTime;
                            break;
                        }
                    case "At System Startup":
                        {
                            //When computer starts.
                            scheduleTrigger.ScheduleRunType = ScheduleTaskRunType.OnBoot;
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }

                // Chooses the types that need a start time by combobox index rather than by text,
                // so it relies on the index matching the ScheduleTaskRunType value. OneTime gets
                // its start time above and OnBoot gets none.
                switch (ScheduleTypeIndex)
                {
                    // Schedule run time is required only for specific run time types.
                    case (int)ScheduleTaskRunType.Daily:
                    case (int)ScheduleTaskRunType.Weekly:
                    case (int)ScheduleTaskRunType.MonthlyByDay:
                    case (int)ScheduleTaskRunType.MonthlyByWeek:
                        scheduleTrigger.StartDateTime = masterDateTime;
                        break;
                }

                // A fresh ScheduleTaskSettings may have no trigger list yet.
                if (_scheduleSettings.Triggers == null)
                {
                    _scheduleSettings.Triggers = new List<ScheduleTrigger>();
                }
                // The trigger goes into the rebuilt instance's list, so triggers from an earlier
                // save on the old instance are not carried over.
                _scheduleSettings.Triggers.Add(scheduleTrigger);
            }

            catch (Exception ex)
            {
                // An exception is logged and the method still returns flag.
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "EnableScheduleTrigger", new string[] { ex.Message });
            }
            return flag;
        }

        /// <summary>
        /// Opens the password window modally, owned by the main window, and blocks until it closes.
        /// </summary>
        private void ShowCredentialDialog()
        {
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
            SchedulePasswordWindow schedulePasswordDialog = new SchedulePasswordWindow();
            schedulePasswordDialog.Owner = mainWindow;
            schedulePasswordDialog.ShowDialog();
            // The window hands the password over through SessionState.Key; it is copied onto the
            // settings here and then cleared from SessionState.
            _scheduleSettings.Password = SessionState.Key;
            SessionState.Key = null;
        }
        /// <summary>
        /// Check whether task is available or not.
        /// </summary>
        /// <returns></returns>
        private Task<bool> IsTaskAvailable(string taskName)
        {
            bool flag = false;
            try
            {
                // Recreated when null so the existence check below always has an instance to call.
                if (_scheduleSettings == null)
                    _scheduleSettings = new ScheduleTaskSettings();

                //Check whether Schedule task is available in Windows task scheduler or not.
                flag = _scheduleSettings.IsTaskExists(taskName);
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "IsTaskAvailable", new string[] { ex.Message });
            }
            return Task.FromResult(flag);
        }
        /// <summary>
        /// Validate dialog settings.
        /// </summary>
        /// <returns></returns>
        private bool ValidateScheduleSettingsAsync()
        {
            // Becomes 1 if any day is checked, so it is only ever 0 or 1.
            int weekCheckBoxCount = 0;
            try
            {
                // Type names are matched here ignoring case, unlike the switch in
                // EnableScheduleTrigger.
                if (string.Equals(ScheduleTypeText, "Weekly", StringComparison.InvariantCultureIgnoreCase))
                {
                    if (IsSundayCheckBoxChecked
                    || IsMondayCheckBoxChecked
                    || IsTuesdayCheckBoxChecked
                    || IsWednesdayCheckBoxChecked
                    || IsThursdayCheckBoxChecked
                    || IsFridayCheckBoxChecked
                    || IsSaturdayCheckBoxChecked)
                    {
                        weekCheckBoxCount += 1;
                    }

                    // The interval is checked before the days, so when both are missing only the
                    // interval message is shown.
                    if (NumericUpDownVM.NumValue == 0)
                    {
                        ErrorText = "'Recur every' value is blank or invalid.";
                        return false;
                    }
                    if (weekCheckBoxCount == 0)
                    {
                        ErrorText = "Invalid weekly task. Ensure one or more days are checked";
                        return false;
                    }
                }

                if (string.Equals(ScheduleTypeText, "Daily", StringComparison.InvariantCultureIgnoreCase))
                {
                    if (NumericUpDownVM.NumValue == 0)
                    {
                        ErrorText = "'Recur every' value is blank or invalid.";
                        return false;
                    }
                }
                else if (string.Equals(ScheduleTypeText, "Monthly", StringComparison.InvariantCultureIgnoreCase))
                {
                    // Blank month text is checked first, then the form chosen by the radio
                    // buttons.
                    if (string.IsNullOrWhiteSpace(MonthComboBoxText))
                    {
                        ErrorText = "Please select at least one month.";
                        return false;
                    }
                    if (IsDaysRadioButtonChecked)
                    {
                        if (NumericUpDownVM.NumValue == 0)
                        {
                            ErrorText = "Days is blank or invalid.";
                            return false;
                        }
                    }
                    if (OnRadioButtonIsChecked)
                    {
                        // Both "On" texts must be non-empty, and either one missing gives the same
                        // message.
                        if (string.IsNullOrEmpty(OnComboBoxText))
                        {
                            ErrorText = "Select the day and number of times.";
                            return false;
                        }
                        else if (string.IsNullOrEmpty(OnDayComboBoxText))
                        {
                            ErrorText = "Select the day and number of times.";
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception is logged and the settings still count as valid.
                ErrorLogger.Instance().WriteError(Guid.Empty, "JobScheduleViewModel", "ValidateScheduleSettingsAsync", new string[] { ex.Message });
            }
            // Types other than Weekly, Daily and Monthly, such as "Once" and "At System Startup",
            // pass with no checks.
            return true;
        }
        #endregion
    }
}
