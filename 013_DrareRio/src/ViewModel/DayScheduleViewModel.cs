/*
 * Edits a device's weekly schedule, made of day entries that each hold time spans. Interval rows
 * in _timeIntervalList carry an Image that marks them as pending add or pending delete. Submit
 * first rejects days that have intervals but no spans. It then rebuilds an eight-day list and
 * applies the pending changes, sorts the days, works out the weekly and begin indices, and writes
 * the schedule. RemoveDaySchedule empties or marks a day and shifts the schedule indices and old
 * bind ids of the days after it, keeping _beginScheduleIndex at the smallest offset.
 */
using Caliburn.Micro;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace DrareRio.ViewModel
{
    public partial class DayScheduleViewModel:Screen
    {
        public ICommand WindowLoadedCommand { get; }
        public ICollectionView DayScheduleList { get; }= CollectionViewSource.GetDefaultView(new List<DayViewModel>());
        public ICollectionView TimeIntervalList { get; } = CollectionViewSource.GetDefaultView(new List<TimeIntervalViewModel>());
        public int DayIndex
        {
            get { return _dayIndex; }
            set
            {
                Set(ref _dayIndex, value);
            }
        }

        public List<string> ActivationMode
        {
            get
            {
                return _activationModeCollection;
            }
        }

        /// <summary>
        /// These static lists are shared by every instance of this view model.
        /// </summary>
        public static List<int> HourListFrom
        {
            get
            {
                return _hourListFrom;
            }
        }

        public static List<int> MinuteListFrom
        {
            get
            {
                return _minuteListFrom;
            }
        }

        public static List<int> HourListTo
        {
            get
            {
                return _hourListTo;
            }
        }

        public static List<int> MinuteListTo
        {
            get
            {
                return _minuteListTo;
            }
        }


        /// <summary>
        /// "NOT_ACTIF" clears the active flag and "ACTIF" sets it. Any other text leaves the flag
        /// as it was.
        /// </summary>
        public string SelectedActivation
        {
            get { return _selectedActivation; }
            set
            {
                Set(ref _selectedActivation, value);
                if (_selectedActivation == "NOT_ACTIF")
                    _isactif = false;
                else if (_selectedActivation == "ACTIF")
                    _isactif = true;
            }
        }

        /// <summary>
        /// These visibilities are auto-properties with no change notification.
        /// </summary>
        public Visibility ListVisibility { get; set; } = Visibility.Hidden;
        public Visibility ModifyDayVisibility { get; private set; } = Visibility.Hidden;
        public Visibility TimespanVisibility { get; private set; }
        public bool IsLoading
        {
            get { return _isLoading; }
            set { Set(ref _isLoading, value); }
        }

        /// <summary>
        /// Detaches the interval view from its source, then appends one row per time span of the
        /// day, each with an enable or disable image. Existing rows are not cleared first.
        /// </summary>
        public void ModifyDaySchedule(DayViewModel day)
        {
            #region prepare day view

            ((CollectionView)TimeIntervalList).DetachFromSourceCollection();
            foreach(var timespan in day.TimeSpan)
            {
                _timeIntervalList.Add(new TimeIntervalViewModel()
                {
                    Day=day,
                    TimeFrom=timespan.TimeFrom,
                    TimeTo=timespan.TimeTo,
                    Activation=timespan.Active,
                    Image=timespan.Active?BitmapTools.Convert(GlobalImage.ENABLE):BitmapTools.Convert(GlobalImage.DISABLE)
                });
            }
            TimespanVisibility = Visibility.Visible;
            ListVisibility = Visibility.Visible;
            ModifyDayVisibility = Visibility.Hidden;


            #endregion
        }

        /// <summary>
        /// Adds a blank interval row with no Day set.
        /// </summary>
        public void AddEmptySelection()
        {
            ListVisibility = Visibility.Visible;
            _timeIntervalList.Add(new TimeIntervalViewModel());
        }

        public void Submit()
        {
            Error = string.Empty;
            // Checks day indices 0 through 7. For each, an interval whose day has no time spans
            // adds a translated warning ("Warning" plus its error type) with the index, and raises
            // the counter.
            for (int i = 0; i < 8; i++)
            {
                var foundinterval = _timeIntervalList.Where(t => t.Day.IndexDay == i && t.Day.TimeSpan.Count == 0)
                                                              .FirstOrDefault();
                if(foundinterval!=null)
                {
                    Error += LanguagesViewModel.Instance.GetValue("Warning"+ foundinterval.Error_Type) + string.Format(" at {0} ",foundinterval.Day.IndexDay) + System.Environment.NewLine;
                    _overlap++;
                }
            }

            // Any warning publishes a single Error event holding all lines, resets the counter and
            // returns without writing anything.
            if (_overlap > 0)
            {
                _eventAggregator.PublishOnUIThreadAsync(new Error(new ResultEntity() { Status = GarmeBex.Entities.Type.Error, Value = Error }));
                _overlap = 0;
                return;
            }

            // The loading flag is cleared as soon as the write has started, not when it completes.
            IsLoading = true;

            _listofbindid = new List<List<TimeSpanEntity>>();
            _listofdays = new Dictionary<int, List<TimeSpanEntity>>();
            var existingDays = _dayList.Where(t => t != null).ToList();
            _dayList.Clear();
            // The day list is rebuilt with eight days, keeping the time spans each day already
            // has. The pending added and deleted intervals are then applied.
            for (int i = 0; i < 8; i++)
            {
                // When two existing days share an index, the first is kept. Days with an index
                // outside 0–7 are dropped.
                _dayList.Add(existingDays.FirstOrDefault(t => t.IndexDay == i) ?? new DayViewModel(i));
            }
            foreach(var time_interval in _timeIntervalList.ToList())
            {
                // Rows are matched by comparing their Image with the add and delete images using
                // ==. Rows with any other image are ignored.
                if(time_interval.Image == _addvalid_image)
                {
                    #region add a new day
                    // An added interval is put into the day it was created for.
                    foreach (var group in _dayList)
                    {
                        if(group != null && group.IndexDay == time_interval.Day.IndexDay)
                        {
                            group.TimeSpan.Add(
                                new TimeSpanEntity()
                                {
                                    TimeFrom=time_interval.TimeFrom,
                                    TimeTo=time_interval.TimeTo,
                                    Active=time_interval.Activation
                                }
                            );
                        }
                    }
                    #endregion
                }
                else if(time_interval.Image == _deleteinvalid_image)
                {
                    #region remove from day
                    // Removes only the first span with the same from and to times in the day with
                    // that index. Nothing changes when there is no such span.
                    var found = _dayList.Where(t => t.IndexDay == time_interval.Day.IndexDay)
                        .Select(t => t.TimeSpan.Where(t => t.TimeFrom == time_interval.TimeFrom && t.TimeTo == time_interval.TimeTo).FirstOrDefault())
                        .FirstOrDefault();
                    
                    if(found!=null)
                        _dayList.Where(t => t.IndexDay == time_interval.Day.IndexDay).FirstOrDefault().TimeSpan.Remove(found);
                    #endregion
                }
            }
            SortWeekDays();
            // The weekly schedule index sent to the device is _bindId plus one.
            _weeklyScheduleIndex = _bindId + 1;
            _dayList = _dayList.Where(t => t != null).ToList();
            // The begin index is the position of the first day with no spans. With days 0–2 filled
            // and day 3 empty it is 3. When every day has spans, IndexOf returns -1 and the list
            // count, 8, is sent.
            _beginScheduleIndex = _dayList.IndexOf(_dayList.Where(t => t.TimeSpan.Count == 0).FirstOrDefault());
            var task = _device.WriteSchedule(_dayList, _weeklyScheduleIndex, _beginScheduleIndex < 0 ? (_dayList.Count) : (_beginScheduleIndex));
            Task.Run(async () => { DisplayResult(await task); });
            // This success message is published at once, before the write result is known.
            // DisplayResult reports the real outcome later.
            _eventAggregator.PublishOnUIThreadAsync(new Message(new ResultEntity() {Status=GarmeBex.Entities.Type.Success,Value=LanguagesViewModel.Instance.GetValue("Successful_Weeksubmit") }));
            IsLoading = false;
        }

        public void Back()
        {
            // Returns to the day list and detaches the interval view from its source.
            ListVisibility = Visibility.Visible;
            TimespanVisibility = Visibility.Hidden;
            
            ((CollectionView)TimeIntervalList).DetachFromSourceCollection();
        }

        public void RemoveTimeInterval(TimeIntervalViewModel time)
        {
            // Only marks the row for deletion. The span is removed from its day in Submit.
            time.Image = _deleteinvalid_image;
            NotifyOfPropertyChange(() => TimeIntervalList);
        }
        public void RemoveDaySchedule(DayViewModel day)
        {
            #region empty days need to be deleted
            // The begin index is updated only when the first empty day is a different day, or when
            // no day is empty.
            var temp = _dayList.Where(t => t.TimeSpan.Count == 0).Select(t => t).FirstOrDefault();
            if (temp == null || temp.IndexDay != day.IndexDay)
            {
                if (day.IndexDay > 1)
                {
                    // For days above 1 the begin index keeps the smallest IndexDay minus
                    // ScheduleIndex. Day 5 with ScheduleIndex 3 gives 2, so a begin of -1 or 4
                    // becomes 2. Day 1 sets it to 0.
                    if (_beginScheduleIndex == -1)
                        _beginScheduleIndex = day.IndexDay - day.ScheduleIndex;
                    else if (_beginScheduleIndex > day.IndexDay - day.ScheduleIndex)
                    {
                        _beginScheduleIndex = day.IndexDay - day.ScheduleIndex;
                    }
                }
                else if (day.IndexDay == 1)
                    _beginScheduleIndex = 0;
            }
            #endregion

            #region recompute kind of binding
            // new kind of binding
            int delta = _beginScheduleIndex - (day.IndexDay - day.ScheduleIndex);
            // ToList runs the lazy Select for every later day, so all their OldBindIDs are
            // rewritten.
            _dayList.Where(t => t.IndexDay > day.IndexDay)
                .Select(t => t.OldBindIDs = t.OldBindIDs.Select(m => m > day.ScheduleIndex ? (byte)(m - delta) : m).ToArray())
                .ToList();
            // remove the schedule index
            _dayList.Where(t => t.IndexDay == day.IndexDay).FirstOrDefault().ScheduleIndex = 0;
            // shift succeeding days
            foreach (var d in _dayList.Where(t => t.IndexDay > day.IndexDay).ToList())
            {
                // Later days move by delta. With begin 1 and day 5 at ScheduleIndex 3, delta is 1
                // - 2 = -1, so their indices go up by one. The byte cast above wraps, so 4 - 5
                // becomes 255.
                d.ScheduleIndex = d.ScheduleIndex - delta;
            }
            // recompute begin schedule index
            _beginScheduleIndex = -1;
            // The begin index is recomputed from every other day. The first day with an index of 1
            // or more sets it, and later days only lower it.
            foreach (var d in _dayList)
            {
                if(d.IndexDay != day.IndexDay)
                {
                    if (_beginScheduleIndex == -1)
                    {
                        if (d.IndexDay > 1)
                            _beginScheduleIndex = d.IndexDay - d.ScheduleIndex;
                        else if (d.IndexDay == 1)
                            _beginScheduleIndex = 0;
                    }
                    else if (_beginScheduleIndex > d.IndexDay - d.ScheduleIndex)
                    {
                        _beginScheduleIndex = d.IndexDay - d.ScheduleIndex;
                    }
                }
            }
            #endregion
            // The index is recorded before the day may be marked with 0 below.
            _daySheduleIndexToDelete = day.IndexDay;
            if (day.TimeSpan.Count > 0)
            {
                // Empties the spans of the day in _dayList with the same index. The loop runs over
                // a copy so that removing spans does not disturb it.
                var mday = _dayList.Where(t => t.IndexDay == day.IndexDay).FirstOrDefault();
                foreach (var m in mday.TimeSpan.ToList())
                    mday.TimeSpan.Remove(m);
                NotifyOfPropertyChange(() => DayScheduleList);
                NotifyOfPropertyChange(() => DayIndex);
            }
            else
            {
                // A day with no time spans is marked removed by setting its index to 0, after its
                // index was recorded above.
                day.IndexDay = 0;
                NotifyOfPropertyChange(() => DayScheduleList);
                NotifyOfPropertyChange(() => DayIndex);
            }
        }
    }
}
