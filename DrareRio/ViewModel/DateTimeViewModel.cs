/*
 * Shows and edits a controller's clock, NTP settings and daylight-saving transitions, with the
 * computer's own clock shown beside them. On creation the view model asks GarmeBexHelper for the
 * controller's DST table, time and NTP settings, and applies each reply on the UI thread. A
 * one-second DispatcherTimer then advances the shown clocks locally instead of asking again.
 * Submit, ForceNTPSync, SubmitDST and AutogenerateTimeTransition send edits back, and their result
 * callbacks clear the loading flags and show a message box. _fromToList and _domboxDST are shared
 * state between the DST loading, editing and sending methods.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using GarmeBex;
using GarmeBex.Entities;
using SoltedorBoxRecipes;
using DrareRio.Properties;
using Prism.Commands;
using Caliburn.Micro;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class DateTimeViewModel: Screen, IShell
    {
        /// <summary>
        /// Ticks once per second on the dispatcher thread and drives Timer_Tick, so the four clocks
        /// move without new requests.
        /// </summary>
        private DispatcherTimer _timer;
        /// <summary>
        /// Holds the DST transitions as (summer, winter) string pairs, where pair i is Summer[i]
        /// and Winter[i]. It is a plain List, so each change must be followed by
        /// FromToList.Refresh() before the view shows it.
        /// </summary>
        private List<Tuple<string, string>> _fromToList;
        /// <summary>
        /// Holds the last DST object received in BuildDST, or the one created in SubmitDST.
        /// SubmitDST reuses it and overwrites its arrays and offsets before each send.
        /// </summary>
        private SoltedorBoxDST _domboxDST;
        #region attributselements
        private ICommand _windowLoadedCommand;
        private DateTime _dombBoxDateTime;
        private DateTime _computerDateTime;
        private DateTime _soltedorBoxDateTimeLocal;
        private DateTime _computerDateTimeLocal;
        /// <summary>
        /// These three fields hold the hour, minute and second fields for a manual time. Submit
        /// checks them with Error_CheckTime before it uses them.
        /// </summary>
        private int _soltedorBoxSecondFill;
        private int _soltedorBoxMinuteFill;
        private int _soltedorBoxHourFill;
        private DateTime _newDateTime;
        private bool _nTpSynchronsationCheck;
        private bool _manualTimeCheck;
        private string _nTpServer1;
        private string _nTpServer2;
        private string _nTpServer3;
        /// <summary>
        /// LocalOffset and SummerDelta are kept in whole hours here and in seconds on the
        /// controller; BuildDST and SubmitDST convert between the two.
        /// </summary>
        private int _localOffset;
        private int _summerDelta;
        private DateTime _dateFrom;
        private DateTime _dateTo;
        private int _hourTo;
        private int _hour;
        /// <summary>
        /// IsLoading1 covers DST and NTP requests answered by GetResultSoltedorBoxRequest, and
        /// IsLoading2 covers the manual time request answered by RefreshSoltedorBoxDateTime.
        /// </summary>
        private bool _isLoading1;
        private bool _isLoading2;

        #endregion
        
        public DateTimeViewModel()
        {
            _fromToList = new List<Tuple<string, string>>();
            // Loading starts on a new thread at once, without waiting for the command. The replies
            // reach the bound properties only through Execute.OnUIThread in OnWindowLoaded.
            var newThread = new Thread(OnWindowLoaded);
            newThread.Start();
            // The same loader is also exposed as a command, so running it later repeats all three
            // requests.
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            // The computer clock is read once here. After that Timer_Tick only adds seconds to
            // these copies.
            ComputerDateTime = DateTime.UtcNow;
            ComputerDateTimeLocal = DateTime.Now;
            DateFrom = DateTime.Now;
            DateTo = DateTime.Now;
            NewDateTime = DateTime.Now;
            SoltedorBoxSecondFill = 0;
            SoltedorBoxMinuteFill = 0;
            SoltedorBoxHourFill = 0;
            // A DispatcherTimer runs its Tick handler on the dispatcher of the thread that creates
            // it. That is why Timer_Tick can set bound properties directly.
            _timer = new DispatcherTimer();
            _timer.Interval = TimeSpan.FromSeconds(1);
            _timer.Tick += new System.EventHandler(Timer_Tick);
            _timer.Start();
            IsLoading1 = false;
            IsLoading2 = false;
        }

        #region binding elements
        public ICommand WindowLoadedCommand
        {
            get => _windowLoadedCommand;
            private set
            {
                // Every setter in this region follows one pattern: it returns early when the value
                // is equal, and otherwise stores the value and raises PropertyChanged once. This
                // keeps the timer and the reloads from flooding the view with events for values
                // that did not change.
                if (Equals(_windowLoadedCommand, value))
                {
                    return;
                }

                _windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        public DateTime SoltedorBoxDateTime
        {
            get => _dombBoxDateTime;
            set
            {
                // Until the controller replies, this backing field holds default(DateTime), and
                // Timer_Tick advances it from there.
                if (DateTime.Equals(_dombBoxDateTime, value))
                {
                    return;
                }

                _dombBoxDateTime = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorBoxDateTime)));
            }
        }
        public DateTime ComputerDateTime
        {
            get => _computerDateTime;
            set
            {
                if (DateTime.Equals(_computerDateTime, value))
                {
                    return;
                }

                _computerDateTime = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ComputerDateTime)));
            }
        }

        public DateTime SoltedorBoxDateTimeLocal
        {
            get => _soltedorBoxDateTimeLocal;
            set
            {
                if (DateTime.Equals(_soltedorBoxDateTimeLocal, value))
                {
                    return;
                }

                _soltedorBoxDateTimeLocal = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorBoxDateTimeLocal)));
            }
        }
        public DateTime ComputerDateTimeLocal
        {
            get => _computerDateTimeLocal;
            set
            {
                if (DateTime.Equals(_computerDateTimeLocal, value))
                {
                    return;
                }

                _computerDateTimeLocal = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ComputerDateTimeLocal)));
            }
        }

        public int SoltedorBoxSecondFill
        {
            get => _soltedorBoxSecondFill;
            set
            {
                if (_soltedorBoxSecondFill == value)
                {
                    return;
                }

                _soltedorBoxSecondFill = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorBoxSecondFill)));
            }
        }

        public int SoltedorBoxMinuteFill
        {
            get => _soltedorBoxMinuteFill;
            set
            {
                if (_soltedorBoxMinuteFill == value)
                {
                    return; 
                }

                _soltedorBoxMinuteFill = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorBoxMinuteFill)));
            }
        }

        public int SoltedorBoxHourFill
        {
            get => _soltedorBoxHourFill;
            set
            {
                if (_soltedorBoxHourFill == value)
                {
                    return;
                }

                _soltedorBoxHourFill = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorBoxHourFill)));
            }
        }
        public DateTime NewDateTime
        {
            get => _newDateTime;
            set
            {
                if (DateTime.Equals(_newDateTime, value))
                {
                    return;
                }

                _newDateTime = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NewDateTime)));
            }
        }

        public bool NTPsynchronisation_Check
        {
            get => _nTpSynchronsationCheck;
            set
            {
                if (_nTpSynchronsationCheck == value)
                {
                    return;
                }

                _nTpSynchronsationCheck = value;
                // NTP_Visibility is derived from this flag, so the change is raised for it as
                // well; without it, the NTP panel would keep its old visibility.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NTP_Visibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NTPsynchronisation_Check)));
            }
        }
        
        public bool ManualTime_Check
        {
            get => _manualTimeCheck;
            set
            {
                if (_manualTimeCheck == value)
                {
                    return;
                }
                _manualTimeCheck = value;
                // ManualTime_Visibility depends on this flag and would not update on its own.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ManualTime_Visibility)));

                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ManualTime_Check)));
            }
        }

        public Visibility ManualTime_Visibility => ManualTime_Check ? Visibility.Visible : Visibility.Collapsed;

        public Visibility NTP_Visibility => NTPsynchronisation_Check ? Visibility.Visible : Visibility.Collapsed;

        public string NTPServer1
        {
            get => _nTpServer1;
            set
            {
                if (string.Equals(_nTpServer1, value, StringComparison.Ordinal))
                {
                    return;
                }

                _nTpServer1 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NTPServer1)));
            }
        }

        public string NTPServer2
        {
            get => _nTpServer2;
            set
            {
                if (string.Equals(_nTpServer2, value, StringComparison.Ordinal))
                {
                    return;
                }

                _nTpServer2 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NTPServer2)));
            }
        }

        public string NTPServer3
        {
            get => _nTpServer3;
            set
            {
                if (string.Equals(_nTpServer3, value, StringComparison.Ordinal))
                {
                    return;
                }

                _nTpServer3 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NTPServer3)));
            }
        }

        /// <summary>
        /// GetDefaultView returns the same view each time for the same list, so calling Refresh()
        /// on this property updates the view the UI is bound to.
        /// </summary>
        public ICollectionView FromToList =>
            _fromToList == null ? null : CollectionViewSource.GetDefaultView(_fromToList);

        public int LocalOffset
        {
            get => _localOffset;
            set
            {
                if (_localOffset == value)
                {
                    return;
                }

                _localOffset = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(LocalOffset)));
            }
        }

        public int SummerDelta
        {
            get => _summerDelta;
            set
            {
                if (_summerDelta == value)
                {
                    return;
                }

                _summerDelta = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SummerDelta)));
            }
        }
        public DateTime DateFrom
        {
            get => _dateFrom;
            set
            {
                if (DateTime.Equals(_dateFrom, value))
                {
                    return;
                }

                _dateFrom = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DateFrom)));
            }
        }

        public DateTime DateTo
        {
            get => _dateTo;
            set
            {
                if (DateTime.Equals(_dateTo, value))
                {
                    return;
                }

                _dateTo = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DateTo)));
            }
        }

        public int HourTo
        {
            get => _hourTo;
            set
            {
                if (_hourTo == value)
                {
                    return;
                }

                _hourTo = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(HourTo)));
            }
        }

        public int Hour
        {
            get => _hour;
            set
            {
                if (_hour == value)
                {
                    return;
                }

                _hour = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Hour)));
            }
        }

        public bool IsLoading1
        {
            get => _isLoading1;
            set
            {
                if(_isLoading1 == value)
                {
                    return;
                }

                _isLoading1 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading1)));
            }
        }

        public bool IsLoading2
        {
            get => _isLoading2;
            set
            {
                if (_isLoading2 == value)
                {
                    return;
                }

                _isLoading2 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading2)));
            }
        }
        #endregion

        #region loading functions
        public void OnWindowLoaded()
        {
            // Each reply is passed through Execute.OnUIThread, because the callbacks may arrive on
            // another thread while the properties they set are bound to the UI. The three requests
            // are independent, and their replies may arrive in any order.
            GarmeBexHelper.GetSoltedorBoxDST(dst => Execute.OnUIThread(() => BuildDST(dst)));
            GarmeBexHelper.GetSoltedorBoxDateTime(datetime => Execute.OnUIThread(() => SetSoltedorBoxDateTime(datetime)));
            GarmeBexHelper.GetSoltedorBoxNTP(ntp => Execute.OnUIThread(() => SetSoltedorBoxNTP(ntp)));
        }

        /// <summary>
        /// Rebuilds the transition list from the controller's DST data and converts its
        /// second-based offsets to hours.
        /// </summary>
        private void BuildDST(SoltedorBoxDST dst)
        {
            _fromToList.Clear();
            // Only as many pairs as the shorter array are kept. For example, 3 summer and 2 winter
            // entries give 2 pairs.
            for (int i = 0; i < dst.Summer.Length && i < dst.Winter.Length; i++)
            {
                _fromToList.Add( new Tuple<string, string>(dst.Summer[i], dst.Winter[i]));
            }

            // The offsets come as strings of seconds, and integer division turns them into whole
            // hours. For example, "7200" becomes 2 and "5400" becomes 1, because the extra half
            // hour is dropped. A null string gives 0, and a string that is not a number makes
            // int.Parse throw.
            LocalOffset = dst.LocalOffset == null ? 0 : int.Parse(dst.LocalOffset) / 3600;
            SummerDelta = dst.SummerDelta == null ? 0 : int.Parse(dst.SummerDelta) / 3600;
            FromToList.Refresh();
            // This is stored last, so SubmitDST edits the same object that was received.
            _domboxDST = dst;
        }

        /// <summary>
        /// Keeps the raw value and its ToLocalTime() conversion side by side for the two clock
        /// displays.
        /// </summary>
        private void SetSoltedorBoxDateTime(DateTime datetime)
        {
            SoltedorBoxDateTime = datetime;
            SoltedorBoxDateTimeLocal = datetime.ToLocalTime();
        }

        private void SetSoltedorBoxNTP(SoltedorBoxNTP ntp)
        {
            // The two check boxes are set as opposites, so exactly one of the NTP and manual
            // panels becomes visible.
            NTPsynchronisation_Check = ntp.NTPClient;
            ManualTime_Check = !ntp.NTPClient;
            NTPServer1 = ntp.NTPServer1;
            NTPServer2 = ntp.NTPServer2;
            NTPServer3 = ntp.NTPServer3;
        }

        /// <summary>
        /// Callback for a manual time set. It clears the busy flag first so the indicator stops
        /// whatever the outcome.
        /// </summary>
        private void RefreshSoltedorBoxDateTime(Result result)
        {
            IsLoading2 = false;

            if (result.Success)
            {
                // On success the time is asked for again, so the display shows the controller's
                // own clock instead of the value entered in Submit.
                GarmeBexHelper.GetSoltedorBoxDateTime(SetSoltedorBoxDateTime);

                // The second argument is the caption, so the box is titled with the text "OK".
                MessageBox.Show(Resources.Success, MessageBoxButton.OK.ToString());
            }
            else
            {
                MessageBox.Show(Resources.Error, MessageBoxButton.OK.ToString());
            }
        }

        /// <summary>
        /// Shared result handler for DST and NTP requests. It clears IsLoading1, and on failure it
        /// shows the reason from the result.
        /// </summary>
        private void GetResultSoltedorBoxRequest(Result result)
        {
            IsLoading1 = false;
            if (result.Success)
            {
                MessageBox.Show(Resources.Success);
            }
            else
            {
                MessageBox.Show(string.Format(Resources.ErrorWithMessage, result.ErrorReason));
            }
        }

        /// <summary>
        /// Fills the date and the hour and minute fields from the current UTC time. The seconds
        /// field is not changed.
        /// </summary>
        public void CopyLocalDateTime()
        {
            NewDateTime = DateTime.UtcNow;
            SoltedorBoxMinuteFill = NewDateTime.Minute;
            SoltedorBoxHourFill = NewDateTime.Hour;
        }

        /// <summary>
        /// Returns 0 when hour is 0–23 and minute and second are 0–59. Otherwise it shows the
        /// ErrorTime message and returns a nonzero value. For example, (24, 0, 0) or (5, 60, 0)
        /// fails, while (23, 59, 59) passes.
        /// </summary>
        public int Error_CheckTime(int hour, int minute, int second)
        {
            if (hour > 23 || hour < 0 || minute > 59 || minute < 0 || second > 59 || second < 0)
            {
                MessageBox.Show(Resources.ErrorTime);
                return 84;
            }
            return 0;
        }

        /// <summary>
        /// Sends either the NTP settings or a manual time, depending on NTPsynchronisation_Check.
        /// Both paths run only after the entered hour, minute and second pass Error_CheckTime.
        /// </summary>
        public void Submit()
        {
            // ForceNTPSync = false makes this a plain settings update; ForceNTPSync below sends
            // the same fields with true.
            var NTP_Config = new SoltedorBoxNTP()
            {
                ForceNTPSync = false,
                NTPClient = NTPsynchronisation_Check,
                NTPServer1 = NTPServer1,
                NTPServer2 = NTPServer2,
                NTPServer3 = NTPServer3
            };
            if (Error_CheckTime(SoltedorBoxHourFill, SoltedorBoxMinuteFill, SoltedorBoxSecondFill) == 0)
            {
                if (NTPsynchronisation_Check)
                {
                    GarmeBexHelper.SetSoltedorBoxNTP(GetResultSoltedorBoxRequest, NTP_Config);
                }
                else
                {
                    // The date part comes from NewDateTime, and the time part comes from the three
                    // fill fields. For example, hour 14, minute 5 and second 0 give 14:05:00 on
                    // NewDateTime's day.
                    var datetime_config = new SoltedorBoxDatetime()
                    {
                        Datetime = new DateTime(NewDateTime.Year, NewDateTime.Month, NewDateTime.Day, SoltedorBoxHourFill, SoltedorBoxMinuteFill, SoltedorBoxSecondFill)
                    };

                    // The entered time is shown straight away, before the controller replies.
                    // RefreshSoltedorBoxDateTime replaces it with the controller's own value when the
                    // call succeeds.
                    SetSoltedorBoxDateTime(datetime_config.Datetime);

                    IsLoading2 = true;
                    GarmeBexHelper.SetSoltedorBoxDateTime(RefreshSoltedorBoxDateTime, datetime_config);
                }
            }
        }

        /// <summary>
        /// Sends the current NTP settings with a request to synchronise now. The outcome is handled
        /// in RefreshAfterForceNTPSync.
        /// </summary>
        public void ForceNTPSync()
        {
            var NTP_Config = new SoltedorBoxNTP()
            {
                ForceNTPSync = true,
                NTPClient = NTPsynchronisation_Check,
                NTPServer1 = NTPServer1,
                NTPServer2 = NTPServer2,
                NTPServer3 = NTPServer3
            };

            GarmeBexHelper.SetSoltedorBoxNTP(RefreshAfterForceNTPSync, NTP_Config);
        }

        private void RefreshAfterForceNTPSync(Result result)
        {
            if (!result.Success)
            {
                // If synchronising fails, the view switches back to manual mode. Both setters
                // raise their visibility properties, so the panels swap.
                ManualTime_Check = true;
                NTPsynchronisation_Check = false;
                MessageBox.Show(Resources.SynchroFailed);
            }
            else
            {
                MessageBox.Show(Resources.SynchroSuccess);
            }
        }

        /// <summary>
        /// Adds one second to each clock on every tick. The local copies are advanced separately
        /// rather than computed again from the UTC values.
        /// </summary>
        private void Timer_Tick(object sender, EventArgs e)
        {
            ComputerDateTime = ComputerDateTime.AddSeconds(1);
            SoltedorBoxDateTime = SoltedorBoxDateTime.AddSeconds(1);
            ComputerDateTimeLocal = ComputerDateTimeLocal.AddSeconds(1);
            SoltedorBoxDateTimeLocal = SoltedorBoxDateTimeLocal.AddSeconds(1);
        }

        #endregion

        #region timezone functions

        public void AutogenerateTimeTransition()
        {
            // Builds transitions from SoltedorBoxDSTFactory and sends them at once through SubmitDST.
            // The current LocalOffset and SummerDelta are sent with them.
            var dombox = SoltedorBoxDSTFactory.Make(5);
            // Any transitions already in the list, whether loaded or added by hand, are replaced
            // by the generated ones before sending.
            _fromToList.Clear();
            for (int i = 0; i < dombox.Summer.Length && i < dombox.Winter.Length; i++)
            {
                _fromToList.Add(new Tuple<string, string>(dombox.Summer[i], dombox.Winter[i]));
            }
            FromToList.Refresh();
            SubmitDST();
        }
        /// <summary>
        /// Copies _fromToList into the DST object in list order and sends it. A new object is
        /// created when nothing was loaded yet.
        /// </summary>
        public void SubmitDST()
        {
            if (_domboxDST == null)
            {
                _domboxDST = new GarmeBex.Entities.SoltedorBoxDST();
            }

            var i = 0;
            _domboxDST.Summer = new string[_fromToList.Count];
            _domboxDST.Winter = new string[_fromToList.Count];
            foreach (var elem in _fromToList)
            {
                _domboxDST.Summer[i] = elem.Item1;
                _domboxDST.Winter[i] = elem.Item2;
                i++;
            }
            // Hours are turned back into seconds for the controller. For example, LocalOffset 2
            // becomes "7200", which is the reverse of the division in BuildDST.
            _domboxDST.LocalOffset = (LocalOffset * 3600).ToString();
            _domboxDST.SummerDelta = (SummerDelta * 3600).ToString();

            // This is set just before the request; GetResultSoltedorBoxRequest clears it when the
            // reply comes.
            IsLoading1 = true;
            GarmeBexHelper.SetSoltedorBoxDST(_domboxDST, GetResultSoltedorBoxRequest);
        }

        public void AddDST()
        {
            // Both hours are checked with zero minutes and seconds, so only the 0–23 range
            // matters. An invalid hour shows the error, and nothing is added.
            if (Error_CheckTime(HourTo, 0, 0) == 0 && Error_CheckTime(Hour, 0, 0) == 0)
            {
                DateTime tsv_Start = new DateTime(DateFrom.Year, DateFrom.Month, DateFrom.Day, Hour, 00, 00);
                DateTime tsv_End = new DateTime(DateTo.Year, DateTo.Month, DateTo.Day, HourTo, 00, 00);
                // In this format T and Z are written as literal characters, and the entered hour
                // is used as it is, with no time zone conversion. For example, Hour 2 gives a
                // string ending in "T02:00:00Z". InvariantCulture keeps the digits and separators
                // the same on every system locale.
                _fromToList.Add(new Tuple<string, string>(tsv_Start.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture), tsv_End.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture)));
                FromToList.Refresh();
            }
        }

        public void RemoveDST(Tuple<string, string> date)
        {
            // Tuple compares its items by value, so this finds the first pair with the same two
            // strings, even though a new tuple is built for the search.
            _fromToList.RemoveAt(_fromToList.IndexOf(new Tuple<string, string>(date.Item1, date.Item2)));
            FromToList.Refresh();
        }
        #endregion

    }

}
