/*
 * Turns one DaySchedule into display values: a background brush, plus two visibilities chosen from
 * its numeric Day. Every computed property reads Dayschedule, so it must be assigned before the
 * view binds. Activation is the text form of the schedule's activation, and it decides whether the
 * day colour applies at all.
 */
using System;
using GarmeBex.Entities;
using System.Windows;
using System.Windows.Media;

namespace DrareRio.ViewModel
{
    public class DayViewModel
    {
        public DaySchedule Dayschedule
        {
            get;
            set;
        }

        public Visibility StaticDayschedule
        {
            get
            {
                // Only days 7 and 8 make this element visible; every other number collapses it.
                return Dayschedule.Day == 7 || Dayschedule.Day == 8 ? Visibility.Visible : Visibility.Collapsed;
            }
        }
        public SolidColorBrush DayBackground
        {
            get
            {
                // An inactive schedule is grey whatever its day, so this check must stay ahead of
                // the switch.
                if (Activation != "Active")
                    return new SolidColorBrush(Colors.LightGray);
                switch (Dayschedule.Day)
                {
                    case 8:
                        return new SolidColorBrush(Color.FromArgb(255, 250, 178, 85));
                    case 7:
                        return new SolidColorBrush(Color.FromArgb(255, 104, 183, 214));
                    case 6:
                        return new SolidColorBrush(Color.FromArgb(255, 25, 118, 210));
                    case 5:
                        return new SolidColorBrush(Color.FromArgb(255, 92, 107, 192));
                    case 4:
                        return new SolidColorBrush(Color.FromArgb(255, 126, 87, 194));
                    case 3:
                        return new SolidColorBrush(Color.FromArgb(255, 233, 30, 99));
                    case 2:
                        return new SolidColorBrush(Color.FromArgb(255, 244, 67, 54));
                    // Any day not listed above, such as 0 or 1, falls here.
                    default:
                        return new SolidColorBrush(Color.FromArgb(255, 142, 187, 105));
                }
            }
        }
        public Visibility TimeSpanOnVisibility
        {
            get
            {
                // Enum.Parse accepts a numeric string, so Day 3 becomes the DayOption member whose
                // value is 3. A number with no named member still parses and ends up Visible.
                var dayOption = (DayOption)Enum.Parse(typeof(DayOption), Dayschedule.Day.ToString());
                if (dayOption.Equals(DayOption.Any) || dayOption.Equals(DayOption.Holiday) || dayOption.Equals(DayOption.Default))
                    return Visibility.Collapsed;
                return Visibility.Visible;
            }
        }

        public string Activation => Dayschedule.Activation.ToString();
    }
}
