/*
 * Caliburn.Micro screen for editing one TimeInterval through start and end hour and minute
 * pickers, with the remove button's visibility, a validity flag and a Trigger event for listeners.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using System;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class TimeIntervalViewModel : Screen
    {
        public TimeInterval Interval { get; }

        public int SelectedHourFrom { get; set; }

        public int SelectedMinuteFrom { get; set; }

        public int SelectedHourTo { get; set; }

        public int SelectedMinuteTo { get; set; }

        public Visibility RemoveVisible { get; set; }

        /// <summary>
        /// Declaring the Trigger event
        /// </summary>
        public event EventHandler Trigger;

        /// <summary>
        /// Backing field for IsValid; it starts false, so a new instance reports invalid until
        /// something sets it.
        /// </summary>
        private bool _validSelection = false;

        public bool IsValid { get => _validSelection; set => _validSelection = value; }

        public void SelectionChanged(TimeInterval interval)
        {

        }

        public bool IsSelectionDone() => true;
    }
}
