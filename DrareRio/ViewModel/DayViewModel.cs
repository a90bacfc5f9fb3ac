/*
 * Wraps one DaySchedule for the schedule list and recomputes its display values from it on every
 * read: whether StaticDayschedule is shown, a background brush, whether intervals are shown, and
 * the localized activation text. Nothing here raises change notifications, so these values only
 * update when the view reads them again.
 */
using System.Linq;
using System.Windows;
using System.Windows.Media;
using GarmeBex.Entities;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class DayViewModel
    {
        public DayViewModel(DaySchedule daySchedule)
        {
            Dayschedule = daySchedule;
        }

        public DaySchedule Dayschedule { get; set; }

        public Visibility StaticDayschedule
        {
            get
            {
                // Visible only for Ids 2 through 254. Ids 0, 1, 255 and anything outside that
                // range give Hidden, which still keeps the layout space.
                if(Dayschedule.Id > 1 && Dayschedule.Id < 255)
                {
                    return Visibility.Visible;
                }

                return Visibility.Hidden;
            }
        }

        public SolidColorBrush DayBackground
        {
            get
            {
                // Every code except exactly "always-off", including unknown ones, gets the white
                // brush.
                if(Dayschedule.Activation != "always-off")
                {
                    return DrareRio.Resources.MyColors.White_FFFFFF;
                }
                
                return DrareRio.Resources.MyColors.Grey_E4E4E4;
            }
        }

        public Visibility TimeSpanOnVisibility
        {
            get
            {
                // Both null and empty collapse the interval area.
                if(Dayschedule.TimespansOn == null || Dayschedule.TimespansOn.Count() == 0)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        public string Activation
        {
            get
            {
                // Unlike the editor's mapping, "force-always-on" has its own text here. Any other
                // unknown code reads as always-off.
                switch(Dayschedule.Activation)
                {
                    case "always-on":
                        return Resources.AlwaysOn;
                    case "per-timespan":
                        return Resources.PerTimespan;
                    case "force-always-on":
                        return Resources.ForceAlwaysOn;
                    default:
                        return Resources.AlwaysOff;
                }
            }
        }
    }
}
