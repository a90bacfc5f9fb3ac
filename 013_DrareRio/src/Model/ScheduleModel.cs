/*
 * Singleton exposing day and week schedule lists. RefreshList assigns nothing; it only raises
 * OnUpdateList so that subscribers can reload.
 */
using GarmeBex;
using GarmeBex.Entities;
using System;
using System.Collections.Generic;

namespace DrareRio.Model
{
    /// <summary>
    /// Schedule model for app configuration data architecture.
    /// </summary>
    public class ScheduleModel
    {
        static ScheduleModel()
        {
        }

        private static readonly ScheduleModel instance = new ScheduleModel();
        public static ScheduleModel Instance
        {
            get { return instance; }
        }

        private ScheduleModel()
        {
        }

        #region Public properties
        /// <summary>
        /// The setters are private, so only this class can replace the lists.
        /// </summary>
        public List<DaySchedule> DaySchedulelist { get; private set; }
        public List<WeekSchedule> WeekSchedulelist { get; private set; }

        #endregion

        #region Public methods
        /// <summary>
        /// Uses a null-conditional invoke, so the call does nothing when there are no subscribers.
        /// </summary>
        public void RefreshList() { OnUpdateList?.Invoke(this, new EventArgs()); }

        public event EventHandler OnUpdateList;
        #endregion
    }
}
