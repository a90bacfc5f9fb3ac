/*
 * Drives a holiday panel that switches between a list of holidays and an edit form for one
 * holiday. Holidays are fetched through GarmeBexHelper.GetHoliday with BuildHolidayList as the
 * callback, which rebuilds the bound list on the UI thread. ModifyHoliday copies a chosen holiday
 * into the date, hour, minute and second fields and hides the list. Submit rebuilds a Holiday from
 * those fields and hands it to GarmeBexHelper.SetHoliday. After a save or a confirmed delete,
 * RefreshHolidayList clears the loading flag, returns to the list and fetches again, while
 * ListVisibility alone decides which of the two views shows.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using Prism.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using PropertyNames = DrareRio.Properties.ViewModelPropertyNames.HolidayPanelViewModelPropertyNames;

namespace DrareRio.ViewModel
{
    public class HolidayPanelViewModel : Screen
    {
        private DateTime _dateFrom;
        private List<HolidayViewModel> _holidayList;
        private ICommand _windowLoadedCommand;
        /// <summary>
        /// Holds the Id of the holiday being edited, not a position in the list; ModifyHoliday
        /// fills it and Submit sends it back as Holiday.Id.
        /// </summary>
        private int _holidayIndex;
        private List<int> _classList;
        private int _selectedClass;
        private Visibility _listVisibility;
        private int _hourFrom;
        private int _minuteFrom;
        private int _secondFrom;
        private int _hourTo;
        private int _minuteTo;
        private int _secondTo;
        private DateTime _dateTo;
        private bool _isLoading;

        public HolidayPanelViewModel()
        {
            _holidayList = new List<HolidayViewModel>();
            // Holidays are fetched once at construction on a separate thread, so the constructor
            // does not wait for the fetch; the same method also backs WindowLoadedCommand, which
            // fetches again each time it runs.
            Thread thread = new (OnWindowLoaded);
            thread.Start();
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);

            // Class choices are fixed at 0 to 3; the chosen value is stored in Holiday.Class as
            // its string form and read back with int.Parse in ModifyHoliday.
            ClassList = new List<int>
            {
                0,
                1,
                2,
                3
            };

            // The panel opens on the list, which leaves the edit form collapsed through
            // ModifyHolidayVisibility.
            ListVisibility = Visibility.Visible;

            IsLoading = false;
        }

        public ICommand WindowLoadedCommand
        {
            get => _windowLoadedCommand;
            private set
            {
                if (Equals(_windowLoadedCommand, value))
                    return;

                _windowLoadedCommand = value;
                OnPropertyChanged(PropertyNames.WindowLoadedCommand);
            }
        }

        public ICollectionView HolidayList
        {
            get
            {
                // CollectionViewSource returns the same default view for the same list each time,
                // and a plain List raises no change events, so BuildHolidayList must call Refresh
                // on this view before bound controls show a rebuilt list.
                return _holidayList == null ? null : CollectionViewSource.GetDefaultView(_holidayList);
            }
        }

        public int HolidayIndex
        {
            get => _holidayIndex;
            set
            {
                if (_holidayIndex.Equals(value))
                    return;

                _holidayIndex = value;
                OnPropertyChanged(PropertyNames.HolidayIndex);
            }
        }

        public List<int> ClassList
        {
            get => _classList;
            private set
            {
                if (Equals(ClassList, value))
                    return;

                _classList = value;
                OnPropertyChanged(PropertyNames.ClassList);
            }
        }

        public int SelectedClass
        {
            get => _selectedClass;
            set
            {
                if (_selectedClass.Equals(value))
                    return;

                _selectedClass = value;
                OnPropertyChanged(PropertyNames.SelectedClass);
            }
        }

        public Visibility ListVisibility
        {
            get => _listVisibility;
            set
            {
                if (_listVisibility == value)
                    return;

                _listVisibility = value;
                // ModifyHolidayVisibility is computed from this property and has no setter of its
                // own, so its change is raised here or the edit form would not toggle.
                OnPropertyChanged(PropertyNames.ModifyHolidayVisibility);
                OnPropertyChanged(PropertyNames.ListVisibility);
            }
        }

        /// <summary>
        /// Always the opposite of the list: a Visible list gives a Collapsed form, and any other
        /// list value shows the form.
        /// </summary>
        public Visibility ModifyHolidayVisibility => ListVisibility == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;

        public int HourFrom
        {
            get => _hourFrom;
            set
            {
                if (_hourFrom.Equals(value))
                    return;

                _hourFrom = value;
                OnPropertyChanged(PropertyNames.HourFrom);
            }
        }

        public int MinuteFrom
        {
            get => _minuteFrom;
            set
            {
                if (_minuteFrom.Equals(value))
                    return;

                _minuteFrom = value;
                OnPropertyChanged(PropertyNames.MinuteFrom);
            }
        }

        public int SecondFrom
        {
            get => _secondFrom;
            set
            {
                if (_secondFrom.Equals(value))
                    return;

                _secondFrom = value;
                OnPropertyChanged(PropertyNames.SecondFrom);
            }
        }

        public DateTime DateFrom
        {
            get => _dateFrom;
            set
            {
                if (DateTime.Equals(_dateFrom, value))
                    return;

                _dateFrom = value;
                OnPropertyChanged(PropertyNames.DateFrom);
                // Picking a start date also moves the end date to the same day, so a different end
                // date has to be set after DateFrom.
                DateTo = value;
            }
        }

        public int HourTo
        {
            get => _hourTo;
            set
            {
                if (_hourTo.Equals(value))
                    return;

                _hourTo = value;
                OnPropertyChanged(PropertyNames.HourTo);
            }
        }

        public int MinuteTo
        {
            get => _minuteTo;
            set
            {
                if (_minuteTo.Equals(value))
                    return;

                _minuteTo = value;
                OnPropertyChanged(PropertyNames.MinuteTo);
            }
        }

        public int SecondTo
        {
            get => _secondTo;
            set
            {
                if (_secondTo.Equals(value))
                    return;

                _secondTo = value;
                OnPropertyChanged(PropertyNames.SecondTo);
            }
        }

        public DateTime DateTo
        {
            get => _dateTo;
            set
            {
                if (DateTime.Equals(_dateTo, value))
                    return;

                _dateTo = value;
                OnPropertyChanged(PropertyNames.DateTo);
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (_isLoading.Equals(value))
                    return;

                _isLoading = value;
                OnPropertyChanged(PropertyNames.IsLoading);
            }
        }

        private void OnWindowLoaded()
        {
            GarmeBexHelper.GetHoliday(BuildHolidayList);
        }

        private void BuildHolidayList(IEnumerable<Holiday> holidayList)
        {
            // A null result leaves the current list as it is.
            if (holidayList == null)
                return;

            // The list backs bound controls, so clearing, filling and refreshing run on the UI
            // thread whichever thread delivers the data.
            Execute.OnUIThread(() =>
            {
                _holidayList.Clear();

                foreach (Holiday holidayData in holidayList)
                {
                    _holidayList.Add(new HolidayViewModel(holidayData));
                }

                HolidayList.Refresh();
            });
        }

        public void RemoveHoliday(HolidayViewModel holiday)
        {
            // Deletion goes ahead only on OK, with the holiday's Id formatted into the question;
            // the list is reloaded once the delete callback runs.
            if (MessageBox.Show(string.Format(Properties.Resources.QuestionDeleteHoliday, holiday.HolidayData.Id), Properties.Resources.DeleteHoliday, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
            {
                GarmeBexHelper.DelHoliday(holiday.HolidayData.Id, RefreshHolidayList);
            }
        }

        /// <summary>
        /// Copies the chosen holiday's Id, class, dates and times into the form and shows the edit
        /// form. Class must parse as an integer, or int.Parse throws.
        /// </summary>
        public void ModifyHoliday(HolidayViewModel holiday)
        {
            HolidayIndex = holiday.HolidayData.Id;
            SelectedClass = int.Parse(holiday.HolidayData.Class);
            DateFrom = holiday.HolidayData.From;
            // Must come after DateFrom, whose setter overwrites DateTo with the start date.
            DateTo = holiday.HolidayData.To;
            // A From time of 08:30:15 gives HourFrom 8, MinuteFrom 30 and SecondFrom 15.
            HourFrom = DateFrom.Hour;
            MinuteFrom = DateFrom.Minute;
            SecondFrom = DateFrom.Second;
            HourTo = DateTo.Hour;
            MinuteTo = DateTo.Minute;
            SecondTo = DateTo.Second;
            ListVisibility = Visibility.Collapsed;
        }

        public void Submit()
        {
            // Only the day parts of DateFrom and DateTo are kept and combined with the separate
            // time fields, e.g. HourFrom 8, MinuteFrom 30, SecondFrom 15 gives 08:30:15 on the
            // DateFrom day; the DateTime constructor throws ArgumentOutOfRangeException for an
            // hour above 23 or a minute or second above 59.
            Holiday holiday = new ()
            {
                Id = HolidayIndex,
                Class = SelectedClass.ToString(),
                From = new DateTime(DateFrom.Year, DateFrom.Month, DateFrom.Day, HourFrom, MinuteFrom, SecondFrom),
                To = new DateTime(DateTo.Year, DateTo.Month, DateTo.Day, HourTo, MinuteTo, SecondTo)
            };

            // IsLoading stays true until RefreshHolidayList runs as the SetHoliday callback.
            IsLoading = true;
            GarmeBexHelper.SetHoliday(holiday, RefreshHolidayList);
        }

        public void Back()
        {
            ListVisibility = Visibility.Visible;
        }

        private void RefreshHolidayList(Result result)
        {
            // The Result is not read: every callback clears the loading flag, returns to the list
            // and reloads the holidays.
            IsLoading = false;
            Back();
            GarmeBexHelper.GetHoliday(BuildHolidayList);
        }
    }
}
