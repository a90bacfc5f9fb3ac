/*
 * Edits one daily time interval as four hour and minute selections parsed from a TimeInterval's
 * colon-separated From and To strings, with -1 meaning nothing is selected. An interval whose From
 * and To are both null starts empty, invalid and with its remove control hidden. SelectionChanged
 * validates the selection once both hours are chosen. When the check passes, it raises Trigger so
 * the owner can react.
 */
using System;
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Properties;
using System.Windows;
using Screen = Caliburn.Micro.Screen;

namespace DrareRio.ViewModel
{
    public class TimeIntervalViewModel : Screen
    {
        public TimeIntervalViewModel(TimeInterval interval)
        {
            Interval = interval;
            // Both null is the empty case. The sentinel -1 makes IsSelectionDone report false
            // until both hours are picked.
            if (interval.From == null
                && interval.To == null)
            {
                RemoveVisible = Visibility.Hidden;
                SelectedHourFrom = -1;
                SelectedMinuteFrom = -1;
                SelectedHourTo = -1;
                SelectedMinuteTo = -1;
                IsValid = false;
                return;
            }

            RemoveVisible = Visibility.Visible;
            // Only the first two parts are used. For example, "08:30" splits into "08" and "30",
            // giving hour 8 and minute 30, and any third part is ignored. int.Parse throws on text
            // that is not a number.
            string[] temp1 = interval.From.Split(':');
            string[] temp2 = interval.To.Split(':');
            SelectedHourFrom = int.Parse(temp1[0]);
            SelectedMinuteFrom = int.Parse(temp1[1]);

            SelectedHourTo = int.Parse(temp2[0]);
            SelectedMinuteTo = int.Parse(temp2[1]);

            IsValid = true;
        }
        
        private TimeInterval _interval;
        public TimeInterval Interval
        {
            get { return _interval; }
            private set
            {
                if (Equals(_interval, value))
                    return;
                _interval = value;
                OnPropertyChanged();
            }
        }

        private int _selectedHourFrom;
        public int SelectedHourFrom
        {
            get { return _selectedHourFrom; }
            set
            {
                if (_selectedHourFrom == value)
                    return;
                _selectedHourFrom = value;
                OnPropertyChanged();
            }
        }

        private int _selectedMinuteFrom;
        public int SelectedMinuteFrom
        {
            get { return _selectedMinuteFrom; }
            set
            {
                if (_selectedMinuteFrom == value)
                    return;
                _selectedMinuteFrom = value;
                OnPropertyChanged();
            }
        }

        private int _selectedHourTo;
        public int SelectedHourTo
        {
            get { return _selectedHourTo; }
            set
            {
                if (_selectedHourTo == value)
                    return;
                _selectedHourTo = value;
                OnPropertyChanged();
            }
        }
        private int _selectedMinuteTo;
        public int SelectedMinuteTo
        {
            get { return _selectedMinuteTo; }
            set
            {
                if (_selectedMinuteTo == value)
                    return;
                _selectedMinuteTo = value;
                OnPropertyChanged();
            }
        }

        private Visibility _removeVsible;
        public Visibility RemoveVisible
        {
            get { return _removeVsible; }
            set
            {
                if (_removeVsible == value)
                    return;
                _removeVsible = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Raised only from SelectionChanged after a selection passes validation, with this view
        /// model as sender.
        /// </summary>
        public event EventHandler Trigger;

        private bool _isValid;
        public bool IsValid
        {
            get { return _isValid; }
            set
            {
                if (_isValid == value)
                    return;
                _isValid = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Start must not be after end, and equal times pass. An end hour above 23 is allowed only
        /// with minute 0, so 24:00 passes and 24:15 is refused. A refusal clears IsValid.
        /// </summary>
        public void SelectionChanged(TimeInterval interval)
        {
            if (IsSelectionDone())
            {
                if (SelectedHourFrom > SelectedHourTo
                    || (SelectedHourFrom == SelectedHourTo && SelectedMinuteFrom > SelectedMinuteTo)
                    || (SelectedHourTo > 23 && SelectedMinuteTo > 0))
                {
                    IsValid = false;
                    MessageBox.Show(Properties.Resources.ErrorInvalidValueTimespan);
                }
                else
                {
                    // Setting IsValid before raising Trigger lets handlers read the updated state.
                    IsValid = true;
                    if (Trigger != null)
                        Trigger(this, EventArgs.Empty);
                }
            }
            else
            {
                // Picking any value on an empty interval reveals the remove control before the
                // selection is complete.
                RemoveVisible = Visibility.Visible;
            }
        }

        public bool IsSelectionDone()
        {
            // Only the hours are checked. A minute left at -1 counts as done and then takes part
            // in the comparisons as -1; for example, from 8:-1 to 8:0 passes.
            if (SelectedHourFrom == -1 || SelectedHourTo == -1)
                return false;
            return true;
        }
    }
}
