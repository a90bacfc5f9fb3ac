/*
 * Exposes holiday-editing state for the view without holding any itself. Every property reads and
 * writes the matching member of the HolidayService singleton, and every command forwards to it.
 * The service therefore owns the list, the selected class, the from/to time parts and the loading
 * flag, and what a view shows depends on the service's current values.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

using Caliburn.Micro;

using DrareRio.Services;

namespace DrareRio.ViewModel
{
    public class HolidayPanelViewModel : Screen
    {
        #region Properties
        public ICommand WindowLoadedCommand => HolidayService.Instance.WindowLoadedCommand;
        public ICollectionView HolidayList => HolidayService.Instance.HolidayListView;
        public int HolidayIndex
        {
            get => HolidayService.Instance.holidayIndex;
            set => HolidayService.Instance.holidayIndex = value;
        }
        public List<int> ClassList => HolidayService.Instance.ClassList;
        public int SelectedClass
        {
            get => HolidayService.Instance.SelectedClass;
            set => HolidayService.Instance.SelectedClass = value;
        }

        /// <summary>
        /// ListVisibility is writable here while ModifyHolidayVisibility is read-only, so only the
        /// service can switch the edit form.
        /// </summary>
        public Visibility ListVisibility
        {
            get => HolidayService.Instance.ListVisibility;
            set => HolidayService.Instance.ListVisibility = value;
        }

        public Visibility ModifyHolidayVisibility => HolidayService.Instance.ModifyHolidayVisibility;
        /// <summary>
        /// The start time is split into hour, minute and second plus DateFrom. Combining them into
        /// one moment is left to the service, and no range check is made here.
        /// </summary>
        public int HourFrom
        {
            get => HolidayService.Instance.hourFrom;
            set => HolidayService.Instance.hourFrom = value;
        }
        public int MinuteFrom
        {
            get => HolidayService.Instance.minuteFrom;
            set => HolidayService.Instance.minuteFrom = value;
        }
        public int SecondFrom
        {
            get => HolidayService.Instance.secondFrom;
            set => HolidayService.Instance.secondFrom = value;
        }
        public System.DateTime DateFrom
        {
            get => HolidayService.Instance.DateFrom;
            set => HolidayService.Instance.DateFrom = value;
        }
        /// <summary>
        /// The end time uses the same four parts as the start.
        /// </summary>
        public int HourTo
        {
            get => HolidayService.Instance.hourTo;
            set => HolidayService.Instance.hourTo = value;
        }
        public int MinuteTo
        {
            get => HolidayService.Instance.minuteTo;
            set => HolidayService.Instance.minuteTo = value;
        }
        public int SecondTo
        {
            get => HolidayService.Instance.secondTo;
            set => HolidayService.Instance.secondTo = value;
        }
        public System.DateTime DateTo
        {
            get => HolidayService.Instance.DateTo;
            set => HolidayService.Instance.DateTo = value;
        }
        public bool IsLoading
        {
            get => HolidayService.Instance.IsLoading;
            set => HolidayService.Instance.IsLoading = value;
        }
        #endregion

        #region Methods
        #region Commands
        /// <summary>
        /// The row's HolidayViewModel is passed straight through, so the service decides how
        /// removal and modification act on its list.
        /// </summary>
        public void RemoveHoliday(HolidayViewModel holiday) => HolidayService.Instance.RemoveHoliday(holiday);
        public void ModifyHoliday(HolidayViewModel holiday) => HolidayService.Instance.ModifyHoliday(holiday);
        /// <summary>
        /// Submit and Back take no arguments; the service works from the state set through the
        /// properties above.
        /// </summary>
        public void Submit()=> HolidayService.Instance.Submit();
        public void Back() => HolidayService.Instance.Back();
        #endregion
        #endregion



        #region Events

        #endregion
    }
}
