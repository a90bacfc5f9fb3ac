/*
 * Plain display model for one WeekSchedule row. It has no base class and implements no change
 * notification, so the view reads its values once per binding. For each of the seven weekdays it
 * exposes a TimeInterval list and a Visibility. It also has background brushes for the weekdays
 * and three holiday slots, a day-id form visibility, a static-schedule visibility and an
 * activation label. Every member except Weekschedule is get-only, so those values can only be set
 * while the instance is constructed.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using System.Collections.Generic;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class WeekViewModel
    {
        /// <summary>
        /// The only settable member; replacing it leaves the get-only lists, brushes and
        /// visibilities as they were.
        /// </summary>
        public WeekSchedule Weekschedule { get; set; }

        public List<TimeInterval> MondayTimeSpanOn { get; }

        public Visibility MondayTimeSpanOnVisibility { get; }

        public List<TimeInterval> TuesdayTimeSpanOn { get; }

        public Visibility TuesdayTimeSpanOnVisibility { get; }

        public List<TimeInterval> WednesdayTimeSpanOn { get; }

        public Visibility WednesdayTimeSpanOnVisibility { get; }

        public List<TimeInterval> ThursdayTimeSpanOn { get; }

        public Visibility ThursdayTimeSpanOnVisibility { get; }

        public List<TimeInterval> FridayTimeSpanOn { get; }

        public Visibility FridayTimeSpanOnVisibility { get; }

        public List<TimeInterval> SaturdayTimeSpanOn { get; }

        public Visibility SaturdayTimeSpanOnVisibility { get; }

        public List<TimeInterval> SundayTimeSpanOn { get; }

        public Visibility SundayTimeSpanOnVisibility { get; }

        /// <summary>
        /// Holiday slots get only a background brush, with no interval list or visibility, unlike
        /// the seven weekdays.
        /// </summary>
        public System.Windows.Media.SolidColorBrush MondayBackground { get; }

        public System.Windows.Media.SolidColorBrush TuesdayBackground { get; }

        public System.Windows.Media.SolidColorBrush WednesdayBackground { get; }

        public System.Windows.Media.SolidColorBrush ThursdayBackground { get; }

        public System.Windows.Media.SolidColorBrush FridayBackground { get; }

        public System.Windows.Media.SolidColorBrush SaturdayBackground { get; }

        public System.Windows.Media.SolidColorBrush SundayBackground { get; }

        public System.Windows.Media.SolidColorBrush Holiday1Background { get; }

        public System.Windows.Media.SolidColorBrush Holiday2Background { get; }

        public System.Windows.Media.SolidColorBrush Holiday3Background { get; }

        public Visibility DayIdFormVisibility { get; }

        public Visibility StaticWeekschedule { get; }

        public string DayActivation { get; }

    }
}
