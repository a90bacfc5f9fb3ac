/*
 * Backs the events panel by exposing the shared EventsManager list, filtered by
 * EventsFilterManager and reversed, with count, search and filter-state properties for binding.
 * Search text is debounced by a 500 ms timer before EventsFilterManager.Search runs. Each filter
 * checkbox immediately writes the inverse flag to EventsFilterManager, reruns the search and
 * adjusts a count of active filters. Most refreshes call NotifyOfPropertyChange with an empty
 * name, which makes bindings reread every property, so EventsList and the counts are rebuilt from
 * the current filter on each read.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Interfaces;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Resources;
using Seal.Logging;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
    public class EventsPanelViewModel : Screen
    {
        /// <summary>
        /// The timer is restarted on every search text change and stopped on its first tick, so
        /// only the last edit within 500 ms triggers a search.
        /// </summary>
        private DispatcherTimer _timer;

        private string _searchText;
        private bool _aliveFilter;
        private bool _loginLogoutFilter;
        private bool _SoltedorDeviceServiceInfoEventFilter;
        private Visibility _lostConnectionVisibility;
        private bool _filterPopup;
        /// <summary>
        /// Counts the filter checkboxes that are on; because each setter returns early on an
        /// unchanged value, every change handler sees a real flip and adds or subtracts one.
        /// </summary>
        private int _activeFilters;

        // ***********************************************************************************
        // constructor
        // ***********************************************************************************

        public EventsPanelViewModel()
        {
            // The timer has to exist before SearchText is set below, because the setter calls
            // OnSearchTextChanged, which stops and starts it.
            _timer = new DispatcherTimer();
            _timer.Interval = TimeSpan.FromMilliseconds(500);
            _timer.Tick += _timer_Tick;

            // _searchText starts null, so this assignment counts as a change and schedules an
            // empty search about 500 ms after construction.
            SearchText = string.Empty;

            // The model has moved to a new All Events List
            EventsManager.Instance.AllEventListUpdate += EventList_Update;

            // The connection was lost, SoltedorDevice stopped
            EventsManager.Instance.OnConnectionLost += ConnectionLost;

            LostConnectionVisibility = Visibility.Hidden;

            // activate default filter
            SoltedorDeviceServiceInfoEventFilter = true;
            // Turning the info filter on moves ActiveFilters from 0 to 1; these two false values
            // match the field defaults, so their setters return early and the count stays 1.
            LoginLogoutFilter = false; // login/logout
            AliveFilter = false;
        }

        public Visibility CancelSearchVisibility => string.IsNullOrWhiteSpace(SearchText) ? Visibility.Collapsed : Visibility.Visible;

        // when SearchText is empty, show the placeholder
        public Visibility PlaceholderVisibility => string.IsNullOrWhiteSpace(SearchText) ? Visibility.Visible : Visibility.Collapsed;

        public string SearchText
        {
            get
            {
                return _searchText;
            }

            set
            {
                // Ordinal comparison means a change in letter case alone still counts as new text
                // and restarts the debounce.
                if (string.Equals(_searchText, value, StringComparison.Ordinal))
                {
                    return;
                }

                _searchText = value;
                // The two visibility properties depend on SearchText and have no setter of their
                // own, so their change is raised here.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(CancelSearchVisibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(PlaceholderVisibility)));
                OnSearchTextChanged();
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SearchText)));
            }
        }

        public bool AliveFilter
        {
            get
            {
                return _aliveFilter;
            }

            set
            {
                if (_aliveFilter == value)
                {
                    return;
                }

                _aliveFilter = value;
                OnAliveFilterChanged();

                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AliveFilter)));
            }
        }

        public bool LoginLogoutFilter
        {
            get
            {
                return _loginLogoutFilter;
            }

            set
            {
                if (_loginLogoutFilter == value)
                {
                    return;
                }

                _loginLogoutFilter = value;
                OnLoginLogoutFilterChanged();
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(LoginLogoutFilter)));
            }
        }

        public bool SoltedorDeviceServiceInfoEventFilter
        {
            get
            {
                return _SoltedorDeviceServiceInfoEventFilter;
            }

            set
            {
                if (_SoltedorDeviceServiceInfoEventFilter == value)
                {
                    return;
                }

                _SoltedorDeviceServiceInfoEventFilter = value;
                OnSoltedorDeviceServiceInfoEventFilterChanged();
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SoltedorDeviceServiceInfoEventFilter)));
            }
        }

        public ICollectionView EventsList
        {
            get
            {
                if (EventsManager.Instance.AllEvents == null)
                {
                    return null;
                }

                // Each read filters AllEvents through the shared predicate and reverses the order,
                // so the view reflects the filter state at the moment bindings reread it; a null
                // AllEvents yields no view.
                var collectionView = CollectionViewSource.GetDefaultView(
                    EventsManager.Instance.AllEvents.Where(EventsFilterManager.Instance.Filter).Reverse());
                return collectionView;
            }
        }

        public Visibility LostConnectionVisibility
        {
            get => _lostConnectionVisibility;
            set
            {
                if (_lostConnectionVisibility == value)
                {
                    return;
                }

                _lostConnectionVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(LostConnectionVisibility)));
            }
        }

        // 3 bar icon
        public bool FilterPopup
        {
            get => _filterPopup;
            set
            {
                if (_filterPopup == value)
                {
                    return;
                }

                _filterPopup = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(FilterPopup)));
            }
        }

        public int ActiveFilters
        {
            get => _activeFilters;
            set
            {
                if (_activeFilters == value)
                {
                    return;
                }

                _activeFilters = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ActiveFiltersVisibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(FilterIco)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ActiveFilters)));
            }
        }

        /// <summary>
        /// ActiveFiltersVisibility and FilterIco are opposites: with 0 active filters the icon
        /// shows and the badge collapses, and with 1 or more the badge shows.
        /// </summary>
        public Visibility ActiveFiltersVisibility
        {
            get => ActiveFilters <= 0 ? Visibility.Collapsed : Visibility.Visible;
        }

        public Visibility FilterIco
        {
            get => ActiveFilters <= 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        private int NumberOfEvents
        {
            // The count is recomputed on every read by running the same predicate over AllEvents,
            // and is 0 when the list is null.
            get => EventsManager.Instance.AllEvents == null ? 0 : EventsManager.Instance.AllEvents.Where(EventsFilterManager.Instance.Filter).Count();
        }

        public string NumberOfEventsText
        {
            // Only counts above one take the plural resource, so 0 and 1 both use the singular
            // wording.
            get => NumberOfEvents > 1 ? NumberOfEvents.ToString() + " " + Properties.Resources.Events : NumberOfEvents.ToString() + " " + Properties.Resources.Event;
        }

        public Visibility NumberOfEventsVisibility
        {
            get => NumberOfEvents <= 0 ? Visibility.Collapsed : Visibility.Visible;
        }

        public ICollectionView FiltersList
        {
            get
            {
                return CollectionViewSource.GetDefaultView(null);
            }
        }

        public void ClearFilter()
        {
            // Each filter that is on is reset through its setter, so its change handler decrements
            // ActiveFilters; from the default state the count goes from 1 to 0.
            AliveFilter = false;
            LoginLogoutFilter = false;
            SoltedorDeviceServiceInfoEventFilter = false;
        }

        public void EnableOrDisableFilterSelector()
        {
            // The setter skips notification when the popup is already open, so this explicit call
            // raises FilterPopup changed either way.
            FilterPopup = true;
            NotifyOfPropertyChange(nameof(FilterPopup));
        }

        public void ClearEventList()
        {
            // Only a Yes answer clears the shared event list and refreshes every binding; No
            // leaves everything as it is.
            if (MessageBox.Show(
                DrareRio.Properties.Resources.QuestionClearEvents,
                DrareRio.Properties.Resources.ClearEventsList,
                MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                Logger.Info("Events: clear events list.");
                EventsManager.Instance.ClearEvent();
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public void CancelSearchText()
        {
            SearchText = string.Empty;
        }

        public void RestartConnection()
        {
            EventsManager.Instance.Restart();
            LostConnectionVisibility = Visibility.Hidden;
        }

        private void ConnectionLost(object sender, EventArgs e)
        {
            LostConnectionVisibility = Visibility.Visible;
        }

        public void OnAliveFilterChanged()
        {
            // The manager flag is the inverse of the checkbox, so checking Alive sets
            // FilterAliveMessage to false; the search is rerun with the current text so the new
            // flag applies at once.
            EventsFilterManager.Instance.FilterAliveMessage = !AliveFilter;
            EventsFilterManager.Instance.Search(SearchText);
            ActiveFilters = AliveFilter ? ActiveFilters + 1 : ActiveFilters - 1;
            NotifyOfPropertyChange(string.Empty);
        }

        public void OnLoginLogoutFilterChanged()
        {
            EventsFilterManager.Instance.FilterLoginLogoutEvents = !LoginLogoutFilter;
            EventsFilterManager.Instance.Search(SearchText);
            ActiveFilters = LoginLogoutFilter ? ActiveFilters + 1 : ActiveFilters - 1;
            NotifyOfPropertyChange(string.Empty);
        }

        public void OnSoltedorDeviceServiceInfoEventFilterChanged()
        {
            EventsFilterManager.Instance.FilterSoltedorDeviceServiceInfoEvents = !SoltedorDeviceServiceInfoEventFilter;
            EventsFilterManager.Instance.Search(SearchText);
            ActiveFilters = SoltedorDeviceServiceInfoEventFilter ? ActiveFilters + 1 : ActiveFilters - 1;
            NotifyOfPropertyChange(string.Empty);
        }

        public void OnSearchTextChanged()
        {
            // Stop then Start resets the 500 ms interval, so typing "abc" quickly produces one
            // search for "abc" instead of three.
            _timer.Stop();
            _timer.Start();
        }

        public void EventList_Update(object sender, AllEventsArgs e)
        {
            // An arriving event whose What matches a type whose checkbox is off is ignored here
            // without a refresh; every other event makes all bindings reread, rebuilding
            // EventsList and the count.
            if (e.Event.What == "SoltedorDeviceServiceInfo" && !SoltedorDeviceServiceInfoEventFilter)
            {
                return;
            }

            if (e.Event.What == "SoltedorDeviceLoginLogoutOk" && !LoginLogoutFilter)
            {
                return;
            }

            NotifyOfPropertyChange(string.Empty);
        }

        private void _timer_Tick(object sender, EventArgs e)
        {
            // The timer is stopped first so it fires once per pause in typing; then the search
            // runs and all bindings reread the filtered list.
            _timer.Stop();
            EventsFilterManager.Instance.Search(SearchText);
            NotifyOfPropertyChange(string.Empty);
        }
    }
}
