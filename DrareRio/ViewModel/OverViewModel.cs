/*
 * Holds two child screens and three GridLength values that a view can bind to size a device pane,
 * an event pane and the gap between them. The constructor starts both panes at equal star weights
 * with a five-unit gap. LeftButton and RightButton each toggle one pane. When both panes are
 * visible, a press collapses one pane and the gap to zero. Any other press restores both panes and
 * the gap. Each property setter raises a change notification only when the new value differs from
 * the stored one.
 */
using System.ComponentModel;
using Caliburn.Micro;
using DrareRio.View;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class OverViewModel : Screen
    {
        #region Fields

        /// <summary>
        /// Child screen for the events pane; assigned once by the constructor and never replaced
        /// afterwards.
        /// </summary>
        private IScreen eventsViewContent;
        private IScreen devicesViewContent;
        private GridLength devicePanel;
        private GridLength eventPanel;
        /// <summary>
        /// Width of the gap between the panes: 5 when both are shown, 0 when one is collapsed.
        /// </summary>
        private GridLength splitterVisibility;

        #endregion

        #region Constructors

        public OverViewModel()
        {
            DevicesViewContent = new DevicesPanelViewModel();
            EventsViewContent = new EventsPanelViewModel();
            DevicePanel = new GridLength(1, GridUnitType.Star);
            EventPanel = new GridLength(1, GridUnitType.Star);
            SplitterVisibility = new GridLength(5);
        }

        #endregion

        #region Properties

        public IScreen EventsViewContent
        {
            get { return eventsViewContent; }
            private set
            {
                // The static Equals tolerates null on either side, so assigning the same screen
                // again raises no notification.
                if (Equals(eventsViewContent, value)) return;
                eventsViewContent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(EventsViewContent)));
            }
        }

        public IScreen DevicesViewContent
        {
            get { return devicesViewContent; }
            private set
            {
                if (Equals(devicesViewContent, value)) return;
                devicesViewContent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DevicesViewContent)));
            }
        }

        public GridLength DevicePanel
        {
            get { return devicePanel; }
            set
            {
                // GridLength equality compares both the value and the unit type, so 1 star and 1
                // pixel count as different values.
                if (devicePanel == value) return;
                devicePanel = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DevicePanel)));
            }
        }

        public GridLength EventPanel
        {
            get { return eventPanel; }
            set
            {
                if (eventPanel == value) return;
                eventPanel = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(EventPanel)));
            }
        }

        public GridLength SplitterVisibility
        {
            get { return splitterVisibility; }
            set
            {
                if (splitterVisibility == value) return;
                splitterVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SplitterVisibility)));
            }
        }

        /// <summary>
        /// Left Button Behavior
        /// </summary>
        public void LeftButton()
        {
            // Collapses the device pane only if both panes are star-sized. For example, after
            // RightButton has set EventPanel to 0, LeftButton takes the outer else branch and
            // restores both panes to 1 star with a 5-unit gap.
            if (EventPanel.IsStar)
            {
                if (DevicePanel.IsStar == true)
                {
                    DevicePanel = new GridLength(0);
                    EventPanel = new GridLength(1, GridUnitType.Star);

                    SplitterVisibility = new GridLength(0);

                }
                else
                {
                    DevicePanel = new GridLength(1, GridUnitType.Star);
                    EventPanel = new GridLength(1, GridUnitType.Star);

                    SplitterVisibility = new GridLength(5);
                }
            }
            else
            {
                DevicePanel = new GridLength(1, GridUnitType.Star);
                EventPanel = new GridLength(1, GridUnitType.Star);

                SplitterVisibility = new GridLength(5);
            }

            // Raises the notification again even when the setter skipped it because the value was
            // unchanged, so the bound gap always refreshes.
            this.NotifyOfPropertyChange(nameof(SplitterVisibility));
        }

        /// <summary>
        /// Right Button Behavior
        /// </summary>
        public void RightButton()
        {
            // Mirrors LeftButton: collapses the event pane when both are star-sized, otherwise
            // restores both panes to equal stars.
            if (DevicePanel.IsStar)
            {
                if (EventPanel.IsStar == true)
                {
                    EventPanel = new GridLength(0);
                    DevicePanel = new GridLength(1, GridUnitType.Star);

                    SplitterVisibility = new GridLength(0);
                }
                else
                {
                    EventPanel = new GridLength(1, GridUnitType.Star);
                    DevicePanel = new GridLength(1, GridUnitType.Star);

                    SplitterVisibility = new GridLength(5);
                }
            }
            else
            {
                EventPanel = new GridLength(1, GridUnitType.Star);
                DevicePanel = new GridLength(1, GridUnitType.Star);

                SplitterVisibility = new GridLength(5);
            }

            this.NotifyOfPropertyChange(nameof(SplitterVisibility));
        }

        #endregion
    }
}
