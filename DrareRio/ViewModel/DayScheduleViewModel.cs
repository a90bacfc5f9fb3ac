/*
 * Drives a screen that lists day schedules and edits one of them at a time. Loading passes
 * BuildDayScheduleList to GarmeBexHelper.GetDaySchedule as the callback, and that callback wraps
 * each schedule in a DayViewModel on the UI thread. ModifyDaySchedule collapses the list to switch
 * to edit mode, copies the chosen schedule's activation and intervals into editable
 * TimeIntervalViewModel rows, and adds one blank row at the end for a new entry. Submit turns the
 * rows back into "HH:mm" strings and sends a new DaySchedule through SetDaySchedule; deletion uses
 * DelDaySchedule. Both share RefreshDayScheduleList, which reloads the list and returns to list
 * mode only on success.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using GarmeBex.Entities;
using Prism.Commands;
using Caliburn.Micro;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class DayScheduleViewModel : Screen
    {
        #region constructor

        public DayScheduleViewModel()
        {
            // Exposes the same fetch as the background thread started below, so each time the
            // command runs, the schedules are requested again.
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);

            // The collection views below wrap these exact list instances. The lists are therefore
            // cleared and refilled in place, never replaced, and Refresh must be called on the
            // view after each change.
            _dayScheduleList = new List<DayViewModel>();
            _timeIntervalList = new List<TimeIntervalViewModel>();

            // The first load runs on a background thread, started once the lists used by
            // BuildDayScheduleList exist.
            Thread thread = new Thread(OnWindowLoaded);
            thread.Start();

            // These three resource strings are what the user picks from. ModifyDaySchedule and
            // Submit translate between them and the stored codes "always-off", "per-timespan" and
            // "always-on" by comparing against the same resources.
            ActivationMode = new List<string>();
            ActivationMode.Add(Resources.AlwaysOff);
            ActivationMode.Add(Resources.PerTimespan);
            ActivationMode.Add(Resources.AlwaysOn);
            // Starting in per-timespan mode makes TimespanVisibility return Visible.
            SelectedActivation = Resources.PerTimespan;

            // List mode is the initial state, and ModifyDayVisibility is always its inverse.
            ListVisibility = Visibility.Visible;

            // Hours 0 to 23 and minutes 0, 15, 30 and 45. These properties are static, so every
            // new instance reassigns the same shared lists.
            HourListFrom = GenerateIntList(24);
            MinuteListFrom = GenerateQuarterList();
            HourListTo = GenerateIntList(24);
            MinuteListTo = GenerateQuarterList();

            IsLoading = false;
        }

        #endregion

        #region properties and attributes

        /// <summary>
        /// Command executed when the window is loaded
        /// </summary>
        public ICommand WindowLoadedCommand
        {
            get { return _windowLoadedCommand; }
            private set
            {
                if (Equals(_windowLoadedCommand, value))
                {
                    return;
                }
                _windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        /// <summary>
        /// GetDefaultView returns the same view object for the same list on each call, so Refresh
        /// through this property acts on the view the UI displays.
        /// </summary>
        public ICollectionView DayScheduleList => _dayScheduleList == null ? null : CollectionViewSource.GetDefaultView(_dayScheduleList);

        public ICollectionView TimeIntervalList => _timeIntervalList == null ? null : CollectionViewSource.GetDefaultView(_timeIntervalList);

        /// <summary>
        /// Id of the schedule being edited. ModifyDaySchedule sets it, and Submit copies it into
        /// the DaySchedule it sends.
        /// </summary>
        public int DayIndex
        {
            get => _dayIndex;
            set
            {
                if (_dayIndex == value)
                {
                    return;
                }
                _dayIndex = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DayIndex)));
            }
        }

        public List<string> ActivationMode
        {
            get => _activationMode;
            private set
            {
                if(Equals(ActivationMode, value))
                {
                    return;
                }

                _activationMode = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ActivationMode)));
            }
        }

        public static List<int> HourListFrom { get; private set; }
        public static List<int> MinuteListFrom { get; private set; }
        public static List<int> HourListTo { get; private set; }
        public static List<int> MinuteListTo { get; private set; }

        public string SelectedActivation
        {
            get => _selectedActivation;
            set
            {
                if (string.Equals(_selectedActivation, value, StringComparison.Ordinal))
                {
                    return;
                }
                _selectedActivation = value;
                // TimespanVisibility is computed from this value, so its change is raised as well.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(TimespanVisibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedActivation)));
            }
        }

        public Visibility ListVisibility 
        { 
            get => _listVisibility; 
            set 
            {
                if (_listVisibility == value)
                {
                    return;
                }

                _listVisibility = value;
                // ModifyDayVisibility is computed from this field, so it is notified together with
                // it.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyDayVisibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ListVisibility)));
            }
        }

        public Visibility ModifyDayVisibility
        {
            get
            {
                // Only Collapsed shows the edit panel; Hidden and Visible both keep it collapsed.
                if(ListVisibility != Visibility.Collapsed)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        public Visibility TimespanVisibility
        {
            get
            {
                // The string == comparison is ordinal and case-sensitive against the resource
                // text, so null or any other value hides the timespan area.
                if(SelectedActivation != Resources.PerTimespan)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Submit sets this to true before its request, and RefreshDayScheduleList clears it
        /// whenever a result arrives, including after a delete.
        /// </summary>
        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (_isLoading == value)
                {
                    return;
                }
                _isLoading = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }
        #endregion

        #region methods

        /// <summary>
        /// Method executed when window is loaded to retrieved daySchedule
        /// </summary>
        private void OnWindowLoaded()
        {
            // Passes BuildDayScheduleList as the callback that receives the fetched schedules.
            GarmeBexHelper.GetDaySchedule(BuildDayScheduleList);
        }

        /// <summary>
        /// Method to build the dayScheduleList from DaySchedule objects
        /// </summary>
        /// <param name="dayScheduleList"></param>
        private void BuildDayScheduleList(IEnumerable<DaySchedule> dayScheduleList)
        {
            // A null result leaves the current list and view untouched.
            if (dayScheduleList == null)
            {
                return;
            }

            // The list backs a view, and the fetch can be started from the constructor's
            // background thread, so the change is marshalled to the UI thread.
            Execute.OnUIThread(() =>
            {
                // The whole list is replaced: it is cleared, then refilled in the order the
                // schedules arrive.
                _dayScheduleList.Clear();
                foreach (DaySchedule day in dayScheduleList)
                {
                    _dayScheduleList.Add(new DayViewModel(day));
                }
                DayScheduleList.Refresh();
            });
        }

        /// <summary>
        /// Method to modify a dayschedule to call by DayView
        /// </summary>
        /// <param name="day"></param>
        public void ModifyDaySchedule(DayViewModel day)
        {
            // Retrieve DaySchedule object from choosen DayViewModel
            DaySchedule dayschedule = day.Dayschedule;
            // Collapsing the list switches to edit mode, which makes ModifyDayVisibility Visible.
            ListVisibility = Visibility.Collapsed;

            // Set activation mode
            switch(dayschedule.Activation)
            {
                case "always-on":
                    SelectedActivation = Resources.AlwaysOn;
                    break;
                case "per-timespan":
                    SelectedActivation = Resources.PerTimespan;
                    break;
                default:
                    SelectedActivation = Resources.AlwaysOff;
                    break;
            }

            // Create all timeInterval to display
            _timeIntervalList.Clear();
            // Each existing interval gets a row whose Trigger is wired to CheckZero. TimespansOn
            // must be non-null here.
            foreach(TimeInterval time in dayschedule.TimespansOn)
            {
                TimeIntervalViewModel timeIntervalViewModel = new TimeIntervalViewModel(time);
                timeIntervalViewModel.Trigger += CheckZero;
                _timeIntervalList.Add(timeIntervalViewModel);
            }
            // A blank row follows the existing ones so that one more interval can be entered.
            AddEmptySelection();

            // Refresh display
            TimeIntervalList.Refresh();
            // Records which schedule Submit will overwrite.
            DayIndex = dayschedule.Id;
        }

        /// <summary>
        /// Method to check if the current timeInterval selection is valid
        /// </summary>
        /// <param name="sender">The object who trigger this method</param>
        /// <param name="e">Empty event</param>
        private void CheckZero(object sender, EventArgs e)
        {
            // Runs when a row raises Trigger, and adds a blank row only when every row, including
            // the sender, reports IsValid. For example, with valid row A and blank row B,
            // completing B makes B removable, detaches its handler and appends a fresh blank row
            // C.
            TimeIntervalViewModel timeInterval = sender as TimeIntervalViewModel;
            foreach(TimeIntervalViewModel time in _timeIntervalList)
            {
                if(!time.IsValid)
                {
                    return;
                }
            }

            timeInterval.RemoveVisible = Visibility.Visible;
            // Unsubscribing ensures each row appends at most one blank row after itself.
            timeInterval.Trigger -= CheckZero;
            AddEmptySelection();

            TimeIntervalList.Refresh();
        }

        public void AddEmptySelection()
        {
            // From and To are null so the row starts unfilled.
            TimeIntervalViewModel timeInterval = new TimeIntervalViewModel(new TimeInterval() { From = null, To = null });
            timeInterval.Trigger += CheckZero;
            _timeIntervalList.Add(timeInterval);
        }

        /// <summary>
        /// Method to store daySchedule modification to the SoltedorBox
        /// </summary>
        public void Submit()
        {
            // Remove last temporary value
            if (_timeIntervalList.Count > 0 && !_timeIntervalList[_timeIntervalList.Count - 1].IsSelectionDone())
            {
                // Only the last row is checked, and it is dropped only if its selection is
                // unfinished, which is normally the blank row. This changes the displayed list
                // itself.
                _timeIntervalList.RemoveAt(_timeIntervalList.Count - 1);
            }

            // Build daySchedule object
            DaySchedule dayschedule;

            // Get activation mode 
            string activation;
            // This is the reverse of the switch in ModifyDaySchedule. Any text that does not match
            // the two resource strings becomes "always-off".
            if(SelectedActivation == Resources.AlwaysOn)
            {
                activation = "always-on";
            }
            else if (SelectedActivation == Resources.PerTimespan)
            {
                activation = "per-timespan";
            }
            else
            {
                activation = "always-off";
            }

            // Build daySchedule object
            dayschedule = new DaySchedule()
            {
                Id = DayIndex,
                Activation = activation,
            };

            // Create all timeinterval
            dayschedule.TimespansOn.Clear();
            foreach (TimeIntervalViewModel time in _timeIntervalList)
            {
                // A minute of -1 is replaced by 0 in the row itself, before formatting.
                if(time.SelectedMinuteFrom == -1)
                {
                    time.SelectedMinuteFrom = 0;
                }

                if(time.SelectedMinuteTo == -1)
                {
                    time.SelectedMinuteTo = 0;
                }

                // Formats each part as two digits. For example, hour 9 with minute -1 becomes
                // "09:00", and hour 17 with minute 45 becomes "17:45". The strings are written
                // into the row's Interval, which is then added to the new schedule.
                time.Interval.From = time.SelectedHourFrom.ToString("00") + ":" + time.SelectedMinuteFrom.ToString("00");
                time.Interval.To = time.SelectedHourTo.ToString("00") + ":" + time.SelectedMinuteTo.ToString("00");
                dayschedule.TimespansOn.Add(time.Interval);
            }

            // Set daySchedule
            IsLoading = true;
            // RefreshDayScheduleList receives the outcome and clears IsLoading.
            GarmeBexHelper.SetDaySchedule(dayschedule, RefreshDayScheduleList);
        }

        /// <summary>
        /// Method to exit daySchedule modification screen
        /// </summary>
        public void Back()
        {
            // Only the visibility changes; the edit rows remain until the next ModifyDaySchedule
            // clears them.
            ListVisibility = Visibility.Visible;
        }

        /// <summary>
        /// Method to remove time interval 
        /// </summary>
        /// <param name="time"></param>
        public void RemoveTimeInterval(TimeIntervalViewModel time)
        {
            // If the row being removed is unfinished, a blank row is appended first, so one stays
            // available after the removal.
            if(!time.IsSelectionDone())
            {
                AddEmptySelection();
            }
            _timeIntervalList.Remove(time);
            TimeIntervalList.Refresh();
        }

        /// <summary>
        /// Shared callback for saving and deleting. A null result shows the invalid-timespan
        /// message, a failed result shows its ErrorReason, and only success reloads the list and
        /// leaves edit mode.
        /// </summary>
        private void RefreshDayScheduleList(Result result)
        {
            IsLoading = false;

            if (result == null)
            {
                MessageBox.Show(Resources.ErrorInvalidValueTimespan);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(String.Format(Resources.ErrorWithMessage, result.ErrorReason));
                return;
            }

            // The reload is requested before Back, and the list itself changes when
            // BuildDayScheduleList runs.
            GarmeBexHelper.GetDaySchedule(BuildDayScheduleList);
            Back();
        }

        public void RemoveDaySchedule(DayViewModel day)
        {
            int dayIndex = day.Dayschedule.Id;
            // Nothing is sent unless the user confirms with OK; the prompt shows the schedule's
            // Id.
            if (MessageBox.Show(String.Format(Resources.QuestionDeleteDaySchedule, dayIndex), Resources.DeleteDaySchedule, MessageBoxButton.OKCancel ) == MessageBoxResult.OK)
            {
                GarmeBexHelper.DelDaySchedule(dayIndex, RefreshDayScheduleList);   
            }
        }
        #endregion

        #region private methods

        /// <summary>
        /// Method to generate list from 0 to nbr - 1 for ComboBox source 
        /// </summary>
        /// <param name="nbr">The number of values in the list</param>
        /// <returns>A list with all values</returns>
        private List<int> GenerateIntList(int nbr)
        {
            List<int> result = new List<int>();
            // For example, nbr 24 gives 0 through 23, and zero or a negative value gives an empty
            // list.
            for(int i = 0; i < nbr; i++)
            {
                result.Add(i);
            }
            return result;
        }

        /// <summary>
        /// Method to generate a list of int for the minutes ComboBox source
        /// 0, 15, 30, 45
        /// </summary>
        /// <returns>A list containing all values</returns>
        private List<int> GenerateQuarterList()
        {
            List<int> result = new List<int>();
            // Steps by 15 while below 60, so the result is exactly 0, 15, 30 and 45.
            for(int i = 0; i < 60; i += 15)
            {
                result.Add(i);
            }
            return result;
        }
        #endregion

        #region attributes

        private ICommand _windowLoadedCommand;
        private List<DayViewModel> _dayScheduleList;
        private List<TimeIntervalViewModel> _timeIntervalList;
        private int _dayIndex;
        private List<string> _activationMode;
        private string _selectedActivation;
        private Visibility _listVisibility;
        private bool _isLoading;

        #endregion
    }
}
