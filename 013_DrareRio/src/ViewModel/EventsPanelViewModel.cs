/*
 * Backs the events panel by setting search predicates on the shared event and filter views held by
 * EventsService, then returning those views. Typing updates SearchText. OnSearchTextChanged then
 * refreshes both views so they re-run the predicates, and raises the placeholder and cancel-button
 * visibilities. Filter state and counts live in the service, so ClearFilter and the count text
 * reflect whatever the service holds.
 */
using System;
using System.ComponentModel;
using System.Windows;

using Caliburn.Micro;


using DrareRio.Custom;
using DrareRio.Events;
using DrareRio.Interfaces;
using DrareRio.Resources;
using DrareRio.Services;
using DrareRio.Views.Dialogs;
using ExpressionBuilder.Common;
using ExpressionBuilder.Generics;

namespace DrareRio.ViewModel
{
    public class EventsPanelViewModel : Screen
    {
        #region Properties
        public Visibility CancelSearchVisibility => String.IsNullOrEmpty(SearchText) ? Visibility.Collapsed : Visibility.Visible;
        public Visibility PlaceholderVisibility => String.IsNullOrEmpty(SearchText) ? Visibility.Visible : Visibility.Hidden;
        public string SearchText { get; set; }
        public bool AliveFilter { get; set; }
        public bool LoginLogoutFilter { get; set; }
        public bool SoltedorDeviceServiceInfoEventFilter { get; set; }

        public ICollectionView EventsList
        {
            get
            {
                // The predicate is set anew each time the view is read and captures this instance,
                // so the current SearchText is used on every refresh.
                EventsService.Instance.eventView.Filter = obj =>
                {
                    var filter = obj as EventViewModel;
                    // Items that are not EventViewModel are hidden.
                    if (filter == null)
                        return false;

                    // An empty or null search shows every event.
                    if (string.IsNullOrEmpty(SearchText))
                        return true;

                    // An event stays when What, RawData, Device, DoorName or Details contains the
                    // text, ignoring case. For example, searching "lock" keeps an event whose
                    // Details reads "Lock opened". An event whose What is null is hidden even if
                    // another field matches. Device, DoorName, What and Details each query
                    // EventsService on every test.
                    return filter.What != null &&
                           (filter.What.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0 ||
                            (filter.RawData != null && filter.RawData.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0) ||
                            (filter.Device != null && filter.Device.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0) ||
                            (filter.DoorName != null && filter.DoorName.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0) ||
                            (filter.Details != null && filter.Details.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0));
                };

                return EventsService.Instance.eventView;
            }
        }
        public Visibility LostConnectionVisibility { get; set; }
        public bool FilterPopup { get; set; }
        public int ActiveFilters { get; set; }
        public Visibility ActiveFiltersVisibility => ActiveFilters > 0 ? Visibility.Visible : Visibility.Hidden;
        public Visibility FilterIco => FilterPopup ? Visibility.Collapsed : Visibility.Visible;
        /// <summary>
        /// Shows filtered over total; 12 of 40 events gives "12/40" followed by the localized
        /// label.
        /// </summary>
        public string NumberOfEventsText => $"{EventsService.Instance.numberOfFilteredEvents}/{EventsService.Instance.numberOfEvents} {Resources.Main_FilteredEvts}";
        public Visibility NumberOfEventsVisibility => EventsService.Instance.numberOfFilteredEvents > 0 ? Visibility.Visible : Visibility.Hidden;



        public ICollectionView FiltersList
        {
            get
            {
                EventsService.Instance.filtersView.Filter = obj =>
                {
                    var filter = obj as FilterCriterion<EventViewModel>;
                    // Default criteria are always listed; others are kept only when their text
                    // contains the search, ignoring case.
                    return String.IsNullOrEmpty(SearchText) || filter.IsDefault
                    ? true
                    : filter.ToString().IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0;

                };
                return EventsService.Instance.filtersView;
            }
        }
        #endregion

        #region Events
        public void ClearFilter()
        {
            // Filters are cleared first and then applied, so the view is rebuilt from an empty
            // filter set.
            EventsService.Instance.FilterManager.ClearFilters();
            EventsService.Instance.FilterManager.ApplyFilters();
        }
        public void EnableOrDisableFilterSelector() => FilterPopup = !FilterPopup;
        public void ClearEventList() => EventsService.Instance.Clear();
        public void CancelSearchText() => SearchText = "";
        public void RestartConnection()
        {
            EventsService.Instance.HandleLostNotification();
        }

        public void OnAliveFilterChanged()
        {

        }
        public void OnLoginLogoutFilterChanged()
        {

        }
        public void OnSoltedorDeviceServiceInfoEventFilterChanged()
        {

        }
        public void OnSearchTextChanged()
        {
            // Both views are refreshed because their predicates read SearchText, which has just
            // changed.
            EventsService.Instance.eventView.Refresh();
            EventsService.Instance.filtersView.Refresh();
            #region Notification
            NotifyOfPropertyChange(() => PlaceholderVisibility);
            NotifyOfPropertyChange(() => CancelSearchVisibility);
            #endregion
        }
        #endregion

        #region Methods
        /// <summary>Event caught on the event list update event.</summary>
        /// <param name="sender">Sender of the event/</param>
        public void EventList_Update(object sender, AllEventsArgs e)
        {
            NotifyOfPropertyChange("Events");
        }
        #endregion
    }
}
