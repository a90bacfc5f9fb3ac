/*
 * Wraps one WeekSchedule for display, turning its per-weekday day-schedule indexes, holiday fields
 * and Activation string into lists, brushes, visibilities and a localized label. Each weekday's
 * time spans are looked up in the shared ScheduleModel.Instance.DaySchedulelist, indexed by that
 * weekday's value, and are read only when the list holds exactly 256 entries. Weekday backgrounds
 * go white or grey through SelectBackgroundColor, which combines the week's Activation with the
 * referenced day schedule's Activation. No change notifications are raised, so every value is
 * recomputed on each read from the current Weekschedule and list.
 */
using GarmeBex.Entities;
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.Resources;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace DrareRio.ViewModel
{
    public class WeekViewModel
    {
        public WeekViewModel(WeekSchedule weekSchedule)
        {
            // Every getter dereferences Weekschedule, so a non-null schedule is required before
            // any binding reads this object.
            Weekschedule = weekSchedule;
        }

        #region effective days

        /// <summary>
        /// Replacing the schedule through this setter raises no notification, so bound views keep
        /// old values until they reread.
        /// </summary>
        public WeekSchedule Weekschedule { get; set; }

        public List<TimeInterval> MondayTimeSpanOn
        {
            get
            {
                // Anything other than exactly 256 entries yields null; with 256 entries, the
                // Monday value is the index, and a value outside 0 to 255 makes the List indexer
                // throw.
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Monday].TimespansOn;
            }
        }

        public Visibility MondayTimeSpanOnVisibility
        {
            get
            {
                // Null and empty lists both hide the row; Hidden keeps its layout space, unlike
                // Collapsed, and each check reruns the list lookup.
                if (MondayTimeSpanOn == null || MondayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> TuesdayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Tuesday].TimespansOn;
            }
        }

        public Visibility TuesdayTimeSpanOnVisibility
        {
            get
            {
                if (TuesdayTimeSpanOn == null || TuesdayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> WednesdayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Wednesday].TimespansOn;
            }
        }

        public Visibility WednesdayTimeSpanOnVisibility
        {
            get
            {
                if (WednesdayTimeSpanOn == null || WednesdayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> ThursdayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Thursday].TimespansOn;
            }
        }

        public Visibility ThursdayTimeSpanOnVisibility
        {
            get
            {
                if (ThursdayTimeSpanOn == null || ThursdayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> FridayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Friday].TimespansOn;
            }
        }

        public Visibility FridayTimeSpanOnVisibility
        {
            get
            {
                if (FridayTimeSpanOn == null || FridayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> SaturdayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Saturday].TimespansOn;
            }
        }

        public Visibility SaturdayTimeSpanOnVisibility
        {
            get
            {
                if (SaturdayTimeSpanOn == null || SaturdayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }

        public List<TimeInterval> SundayTimeSpanOn
        {
            get
            {
                if (ScheduleModel.Instance.DaySchedulelist.Count != 256)
                    return null;
                return ScheduleModel.Instance.DaySchedulelist[Weekschedule.Sunday].TimespansOn;
            }
        }

        public Visibility SundayTimeSpanOnVisibility
        {
            get
            {
                if (SundayTimeSpanOn == null || SundayTimeSpanOn.Count() == 0)
                    return Visibility.Hidden;

                return Visibility.Visible;
            }
        }
        #endregion

        #region Day backgrounds
        /// <summary>
        /// White when SelectBackgroundColor returns true, grey otherwise; for example a "per-day"
        /// week whose Monday points to an "always-off" day schedule shows grey.
        /// </summary>
        public SolidColorBrush MondayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Monday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush TuesdayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Tuesday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush WednesdayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Wednesday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush ThursdayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Thursday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush FridayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Friday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush SaturdayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Saturday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush SundayBackground
        {
            get
            {
                if (SelectBackgroundColor(Weekschedule.Sunday))
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        /// <summary>
        /// Holiday backgrounds never consult DaySchedulelist: Holiday1 0 under "per-day" gives
        /// grey, while Holiday1 5 gives white even when the week is "always-off".
        /// </summary>
        public SolidColorBrush Holiday1Background
        {
            get
            {
                if (Weekschedule.Holiday1 != 0 || Weekschedule.Activation == "always-on" || Weekschedule.Activation == "force-always-on")
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush Holiday2Background
        {
            get
            {
                if (Weekschedule.Holiday2 != 0 || Weekschedule.Activation == "always-on" || Weekschedule.Activation == "force-always-on")
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }

        public SolidColorBrush Holiday3Background
        {
            get
            {
                if (Weekschedule.Holiday3 != 0 || Weekschedule.Activation == "always-on" || Weekschedule.Activation == "force-always-on")
                    return MyColors.White_FFFFFF;
                else
                    return MyColors.Grey_E4E4E4;
            }
        }
        #endregion

        #region effective visibilaty
        /// <summary>
        /// Visible only for the exact string "per-day"; Collapsed removes the form from the layout
        /// entirely.
        /// </summary>
        public Visibility DayIdFormVisibility
        {
            get
            {
                if (Weekschedule.Activation == "per-day")
                    return Visibility.Visible;
                else
                    return Visibility.Collapsed;
            }
        }

        public Visibility StaticWeekschedule
        {
            get
            {
                // Visible only for ids 2 through 254; ids 0, 1 and 255 or above are collapsed.
                if (Weekschedule.Id > 1 && Weekschedule.Id < 255)
                    return Visibility.Visible;
                else
                    return Visibility.Collapsed;
            }
        }

        public string DayActivation
        {
            get
            {
                // A null or unrecognized Activation shows the same AlwaysOff label as
                // "always-off".
                switch (Weekschedule.Activation)
                {
                    case "always-on":
                        return Properties.Resources.AlwaysOn;
                    case "always-off":
                        return Properties.Resources.AlwaysOff;
                    case "per-day":
                        return Properties.Resources.PerDay;
                    case "force-always-on":
                        return Properties.Resources.ForceAlwaysOn;
                    default:
                        return Properties.Resources.AlwaysOff;
                }
            }
        }
        #endregion

        /// <summary>
        /// Checks run in order: an "always-off" week is grey, then a missing or wrongly sized list
        /// is grey, then a "per-day" week with an "always-off" day is grey, and anything else is
        /// white.
        /// </summary>
        private bool SelectBackgroundColor(int day)
        {
            if (Weekschedule.Activation == "always-off")
                return false;
            // The null and size checks come before the indexer, so the lookup below only runs on a
            // list of 256 entries.
            if (ScheduleModel.Instance.DaySchedulelist == null || ScheduleModel.Instance.DaySchedulelist.Count != 256)
                return false;
            // Only this pairing turns a day grey, so a "force-always-on" week whose day schedule
            // is "always-off" still shows white.
            if (ScheduleModel.Instance.DaySchedulelist[day].Activation == "always-off" && Weekschedule.Activation == "per-day")
                return false;
            return true;
        }
    }
}
