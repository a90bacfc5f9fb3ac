/*
 * Derives display values for one Holiday: a background brush picked by where its class sits in
 * HolidayService's ClassList, and a visibility for the date range.
 */
using GarmeBex.Entities;

using System.Windows;
using System.Windows.Media;
using DrareRio.Services;
using DrareRio.Resources;

namespace DrareRio.ViewModel
{
    public class HolidayViewModel
    {
        #region Properties
        public Holiday HolidayData {get;set;}
        public SolidColorBrush HolidayBackground
        {
            get
            {
                var holidayClass = HolidayService.Instance.ClassList;
                // FindIndex gives the class's position. With ClassList [2, 5, 9], a class of 9
                // yields 2 and the third brush. A class missing from the list yields -1 and, like
                // positions of 5 and above, takes the default brush.
                switch(holidayClass.FindIndex(x=>x.Equals(HolidayData.Class)))
                {
                    case 0:
                        return new SolidColorBrush(Color.FromArgb(255, 104, 183, 214));
                    case 1:
                        return new SolidColorBrush(Color.FromArgb(255, 25, 118, 210));
                    case 2:
                        return new SolidColorBrush(Color.FromArgb(255, 92, 107, 192));
                    case 3:
                        return new SolidColorBrush(Color.FromArgb(255, 126, 87, 194));
                    case 4:
                        return new SolidColorBrush(Color.FromArgb(255, 233, 30, 99));
                    default:
                        return new SolidColorBrush(Color.FromArgb(255, 244, 67, 54));
                }
            }
        }
        public Visibility HolidayFromToVisibility
        {
            get
            {
                // A one-day holiday, where DateFrom equals DateTo, hides the from/to range.
                if (HolidayData.When.DateFrom.Equals(HolidayData.When.DateTo))
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }
        #endregion
    }
}
