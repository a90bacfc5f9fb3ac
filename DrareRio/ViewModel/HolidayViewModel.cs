/*
 * Wraps one Holiday entity for a row of the holiday list. The from-to part shows only when To
 * differs from DateTime.MinValue; otherwise it is hidden but keeps its space, and the row
 * background turns grey instead of white.
 */
using System;
using System.Windows;
using System.Windows.Media;

namespace DrareRio.ViewModel
{
    public class HolidayViewModel
    {
        public HolidayViewModel(GarmeBex.Entities.Holiday holiday)
        {
            HolidayData = holiday;
        }

        public GarmeBex.Entities.Holiday HolidayData { get; set; }

        public SolidColorBrush HolidayBackground
        {
            get
            {
                return HolidayFromToVisibility != Visibility.Visible ? Resources.MyColors.Grey_E4E4E4 : Resources.MyColors.White_FFFFFF;
            }
        }

        public Visibility HolidayFromToVisibility
        {
            get
            {
                return HolidayData.To != DateTime.MinValue ? Visibility.Visible : Visibility.Hidden;
            }
        }
    }
}
