/*
 * Lays out the overview as a devices panel and an events panel separated by a splitter. LeftButton
 * and RightButton toggle between the split layout and the events panel alone by swapping three
 * grid lengths.
 */
using DrareRio.NavigationViewModel;
using System.Windows;

using Caliburn.Micro;

namespace DrareRio.ViewModel
{
    public class OverViewModel : Screen
    {
        /// <summary>
        /// Expression-bodied, so each read creates a new EventsViewModel; DevicesViewContent
        /// likewise builds a new DevicesViewModel that is given this screen.
        /// </summary>
        public IScreen EventsViewContent => new EventsViewModel();
        public IScreen DevicesViewContent => new DevicesViewModel(this);
        public GridLength DevicePanel { get; set; }
        public GridLength EventPanel { get; set; }
        public GridLength SplitterVisibility { get; set; }

        public void LeftButton()
        {
            // A devices width of 0, which is also the value of a fresh GridLength, restores the
            // split: devices take the star space, the splitter is 10 pixels and events get 150
            // pixels. Otherwise devices and splitter collapse and events fill the width.
            if(DevicePanel.Value == 0)
            {
                DevicePanel = new GridLength(1, GridUnitType.Star);
                SplitterVisibility = new GridLength(10, GridUnitType.Pixel);
                EventPanel = new GridLength(150);

                NotifyOfPropertyChange(() => DevicePanel);
                NotifyOfPropertyChange(() => SplitterVisibility);
                NotifyOfPropertyChange(() => EventPanel);
            }
            else
            {
                DevicePanel = new GridLength(0, GridUnitType.Star);
                SplitterVisibility = new GridLength(0, GridUnitType.Pixel);
                EventPanel = new GridLength(1, GridUnitType.Star);

                NotifyOfPropertyChange(() => DevicePanel);
                NotifyOfPropertyChange(() => SplitterVisibility);
                NotifyOfPropertyChange(() => EventPanel);
            }
        }

        public void RightButton()
        {
            // An events width of 150 marks the split layout, so this collapses to events only; any
            // other width restores the split.
            if (EventPanel.Value == 150)
            {
                DevicePanel = new GridLength(0, GridUnitType.Star);
                SplitterVisibility = new GridLength(0, GridUnitType.Pixel);
                EventPanel = new GridLength(1, GridUnitType.Star);

                NotifyOfPropertyChange(() => DevicePanel);
                NotifyOfPropertyChange(() => SplitterVisibility);
                NotifyOfPropertyChange(() => EventPanel);
            }
            else
            {
                DevicePanel = new GridLength(1, GridUnitType.Star);
                SplitterVisibility = new GridLength(10, GridUnitType.Pixel);
                EventPanel = new GridLength(150);

                NotifyOfPropertyChange(() => DevicePanel);
                NotifyOfPropertyChange(() => SplitterVisibility);
                NotifyOfPropertyChange(() => EventPanel);
            }
        }
    }
}
