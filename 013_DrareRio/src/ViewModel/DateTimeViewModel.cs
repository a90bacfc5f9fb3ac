/*
 * Backs the device date and time screen, which reads and writes the box clock, NTP settings and
 * daylight-saving rules. Submit relabels the edited NewDateTime as UTC by building it from its
 * parts. SubmitDST rebuilds the from and to dates for the current year and passes them, with the
 * offsets, to WriteDST. AutogenerateTimeTransition fills those dates from the computer's time
 * zone. Setters for hour-based values accept only 0–23, which Error_CheckTime checks. AddDST and
 * RemoveDST keep a list of season string pairs and refresh the list view after each change.
 */
using Caliburn.Micro;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Services;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace DrareRio.ViewModel
{
    public partial class DateTimeViewModel : Screen,IShell
    {
        public ICommand WindowLoadedCommand { get; }
        public DateTime SoltedorBoxDateTime { get; set; }
        public DateTime ComputerDateTime { get; set; }
        /// <summary>
        /// An auto-property with no notification of its own. LocalOffset raises a notification for
        /// it, and AutogenerateTimeTransition recomputes it.
        /// </summary>
        public DateTime SoltedorBoxDateTimeLocal { get; set; }

        public int SoltedorBoxSecondFill
        {
            get { return _soltedorBoxSecondFill; }
            set { Set(ref _soltedorBoxSecondFill, value); }
        }

        public int SoltedorBoxMinuteFill
        {
            get { return _soltedorBoxMinuteFill; }
            set { Set(ref _soltedorBoxMinuteFill, value); }
        }

        public int SoltedorBoxHourFill
        {
            get { return _soltedorBoxHourFill; }
            set { Set(ref _soltedorBoxHourFill, value); }
        }

        public DateTime NewDateTime { get; set; }

        /// <summary>
        /// Also notifies NTP_Visibility, which returns its backing field _NTP_Visibility.
        /// </summary>
        public bool NTPsynchronisation_Check
        {
            get { return _NTPsynchronisation; }
            set { Set(ref _NTPsynchronisation, value);
                NotifyOfPropertyChange(() => NTP_Visibility);
            }
        }

        /// <summary>
        /// Also notifies ManualTime_Visibility, which returns its backing field
        /// _ManualTimeVisibility.
        /// </summary>
        public bool ManualTime_Check
        {
            get { return _manualTime; }
            set
            {
                Set(ref _manualTime, value);
                NotifyOfPropertyChange(() => ManualTime_Visibility);
            }

        }

        public Visibility ManualTime_Visibility
        {
            get { return _ManualTimeVisibility; }
        }

        public Visibility NTP_Visibility
        {
            get { return _NTP_Visibility; }
        }

        public string NTPServer1
        {
            get { return _NTPserver1; }
            set { Set(ref _NTPserver1, value); }
        }

        public string NTPServer2
        {
            get { return _NTPserver2; }
            set { Set(ref _NTPserver2, value); }
        }

        public string NTPServer3
        {
            get { return _NTPserver3; }
            set { Set(ref _NTPserver3, value); }
        }

        /// <summary>
        /// The default view over a list created at construction.
        /// </summary>
        public ICollectionView FromToList { get; } = CollectionViewSource.GetDefaultView(new List<Tuple<string,string>>());

        /// <summary>
        /// Checked as an hour, so only 0–23 is stored. A rejected value leaves the field unchanged
        /// and raises no notification. SubmitDST passes this value to WriteDST as localoffsetmin.
        /// </summary>
        public int LocalOffset
        {
            get { return _localOffset; }
            set
            {
                if (this.Error_CheckTime(value, 0, 0) == 0)
                {
                    Set(ref _localOffset, value);
                    NotifyOfPropertyChange(() => SoltedorBoxDateTimeLocal);
                }
            }
        }

        /// <summary>
        /// Uses the same 0–23 check as LocalOffset. SubmitDST subtracts LocalOffset from it.
        /// </summary>
        public int SummerDelta
        {
            get { return _summerDelta; }
            set
            {
                if(this.Error_CheckTime(value,0,0)==0)
                    Set(ref _summerDelta, value);
            }
        }
        public DateTime DateFrom
        {
            get { return _dateFrom; }
            set { Set(ref _dateFrom, value); }
        }

        public DateTime DateTo
        {
            get { return _dateTo; }
            set { Set(ref _dateTo, value); }
        }

        /// <summary>
        /// Only 0–23 is stored, and other values are dropped without any notification.
        /// </summary>
        public int HourTo
        {
            get { return _hourTo; }
            set
            {
                if (this.Error_CheckTime(value, 0, 0) == 0)
                    Set(ref _hourTo, value);
            }
        }

        /// <summary>
        /// Uses the same 0–23 rule as HourTo.
        /// </summary>
        public int Hour
        {
            get { return _hour; }
            set
            {
                if (this.Error_CheckTime(value, 0, 0) == 0)
                    Set(ref _hour, value);
            }
        }

        public DateTime ComputerDateTimeLocal
        {
            get { return _computerTimeLocal; }
            set
            {
                _computerTimeLocal = value;
                NotifyOfPropertyChange(nameof(ComputerDateTimeLocal));
            }
        }

        public bool IsLoading1
        {
            get { return _isLoading1; }
            set
            {
                _isLoading1 = value;
                NotifyOfPropertyChange(nameof(IsLoading1));
            }
        }

        public bool IsLoading2
        {
            get { return _isLoading2; }
            set
            {
                _isLoading2 = value;
                NotifyOfPropertyChange(nameof(IsLoading2));
            }
        }

        public void OnWindowLoaded()
        {
        }

        public void CopyLocalDateTime()
        {
            // NewDateTime is an auto-property, so its notification is raised here by hand.
            NewDateTime = SoltedorBoxDateTime.DeviceOffset();
            NotifyOfPropertyChange(nameof(NewDateTime));
        }

        /// <summary>
        /// Checks hour, then minute, then second, and returns the code of the first one out of
        /// range: an hour of 24 gives 1. Returns 0 when all are valid. The setters here pass minute
        /// and second as 0, so only the hour decides.
        /// </summary>
        public int Error_CheckTime(int hour, int minute, int second)
        {
            if (hour < 0 || hour > 23)
                return 1;
            if (minute < 0 || minute > 59)
                return 2;
            if (second < 0 || second > 59)
                return 3;
            return 0;
        }

        public void Submit()
        {
            // Builds a UTC value from 1-1-1 UTC plus NewDateTime's time of day, then adds year-1,
            // month-1 and day-1. For month 3, day 15 at 10:30:00 this adds 2 months and 14 days.
            // The parts are kept as they are, so the local reading is relabelled UTC, not
            // converted.
            var task = _device.WriteDateTime(
                (DateTime.SpecifyKind(new DateTime(1, 1, 1), DateTimeKind.Utc) +
                new TimeSpan(NewDateTime == null ? 0 : NewDateTime.Hour, NewDateTime == null ? 0 : NewDateTime.Minute, NewDateTime == null ? 0 : NewDateTime.Second))
                .AddYears(NewDateTime == null ? 0 : NewDateTime.Year - 1)
                .AddMonths(NewDateTime == null ? 0 : NewDateTime.Month - 1)
                .AddDays(NewDateTime == null ? 0 : NewDateTime.Day - 1)
                );
            Task.Run(async () => { DisplayResult(await task); });
        }

        void WriteDST(int localoffsetmin,int summeroffsetmin,DateTime season_being_from,DateTime season_being_to)
        {
            // The second value is local plus summer offset, and the year comes from the computer
            // clock. SubmitDST passes SummerDelta minus LocalOffset as the summer offset, so
            // LocalOffset 1 and SummerDelta 2 send 1 and 2.
            var task = _device.WriteDST((short)localoffsetmin, (short)(localoffsetmin + summeroffsetmin), DateTime.Now.Year.To<ushort>(), season_being_from, season_being_to);
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Asks the device to synchronise with NTP now and shows the result.
        /// </summary>
        public void ForceNTPSync()
        {
            var t = _device.ForceNTPSync();
            Task.Run(async () => { DisplayResult(await t); });
        }

        /// <summary>
        /// Takes the daylight change dates and times from the computer's time zone for the current
        /// year.
        /// </summary>
        public void AutogenerateTimeTransition()
        {
            var twmonths = DateTime.SpecifyKind(new DateTime(1, 1, 1), DateTimeKind.Utc).To(DateTime.Now.Year);

            // Builds both dates the same way Submit does, as time of day on a year-1 UTC base and
            // then years, months and days. The backing fields are written directly, so the
            // notifications are raised below.
            _dateFrom= DateTime.SpecifyKind(new DateTime(1, 1, 1), DateTimeKind.Utc) + TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Start.TimeOfDay;
            _dateTo= DateTime.SpecifyKind(new DateTime(1, 1, 1), DateTimeKind.Utc) + TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).End.TimeOfDay;

            _dateFrom = _dateFrom.AddYears(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Start.Year - 1);
            _dateFrom = _dateFrom.AddMonths(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Start.Month - 1);
            _dateFrom = _dateFrom.AddDays(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Start.Day - 1);

            _dateTo = _dateTo.AddYears(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).End.Year - 1);
            _dateTo = _dateTo.AddMonths(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).End.Month - 1);
            _dateTo = _dateTo.AddDays(TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).End.Day - 1);
            NotifyOfPropertyChange(nameof(DateFrom));
            NotifyOfPropertyChange(nameof(DateTo));

            // Assigned through the auto-property, so no notification is raised for it here.
            SoltedorBoxDateTimeLocal = SoltedorBoxDateTime.Offset(LocalOffset);
        }

        public void SubmitDST()
        {
            // The date's own year is ignored: only month, day and time are used, and the year is
            // then set to the current one.
            DateTime _from = new DateTime(1, 1, 1, DateFrom.Hour, DateFrom.Minute, DateFrom.Second);
            if (DateFrom.Month > 1)
                _from = _from.AddMonths(DateFrom.Month - 1);

            // The days are added in year 1, which is not a leap year. A February 29 therefore
            // becomes March 1: February 1 plus 28 days.
            if (DateFrom.Day > 1)
                _from = _from.AddDays(DateFrom.Day - 1);

            _from = _from.AddYears(DateTime.Now.Year - _from.Year);



            DateTime _to = new DateTime(1, 1, 1, DateTo.Hour, DateTo.Minute, DateTo.Second);
            if (DateTo.Month > 1)
                _to = _to.AddMonths(DateTo.Month - 1);

            if (DateTo.Day > 1)
                _to = _to.AddDays(DateTo.Day - 1);

            _to = _to.AddYears(DateTime.Now.Year - _to.Year);

            // Passes SummerDelta minus LocalOffset, and WriteDST adds LocalOffset back, so the
            // second value sent equals SummerDelta.
            WriteDST(LocalOffset, SummerDelta - LocalOffset, _from, _to);
        }

        public void AddDST()
        {
            // Hides the start panel and stores the season as two strings of the form
            // day/month-hour:minute:second.
            StartDSTVisibility = Visibility.Hidden;
            var season = new Tuple<string, string>(
                string.Format("{0}/{1}-{2}:{3}:{4}", FromDay, FromMonth, FromHour, FromMinutes, FromSecond),
                string.Format("{0}/{1}-{2}:{3}:{4}", ToDay, ToMonth, ToHour, ToMinutes, ToSecond)
                );
            _seasons.Add(season);

            RefreshList();
        }

        public void RemoveDST(Tuple<string,string> date)
        {
            // Tuple does not overload ==, so only the same tuple instance matches, not an equal
            // one. SingleOrDefault throws if that instance was added twice. The list is refreshed
            // even when nothing was removed.
            var datetoremove = _seasons.Where(t => t == date).SingleOrDefault();
            if (datetoremove != null)
                _seasons.Remove(datetoremove);
            RefreshList();
        }
    }

}
