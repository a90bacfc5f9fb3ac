/*
 * Singleton for the event screen's filters: three toggles (alive messages, web login and logout,
 * device service info) and a free-text search, each ending in UpdateFilter. For every received
 * event, EventsManager checks Filter.IsActivate and Filter.Statement. When the filter is not
 * active, it falls back to the three toggles.
 */
using GarmeBex.Entities;
using DrareRio.ViewModel;
using ExpressionBuilder.Generics;
using System;
using System.Linq;

namespace DrareRio.Manager
{
    public partial class EventsFilterManager
    {
        #region Singleton
        /// <summary>
        /// Explicit static constructor, the same lazy-singleton idiom as the other managers.
        /// </summary>
        static EventsFilterManager()
        { }

        private static readonly EventsFilterManager instance = new EventsFilterManager();

        public static EventsFilterManager Instance
        {
            get { return instance; }
        }
        #endregion

        #region Public properties
        public Filter<EventViewModel> Filter { get { return _filter; } }
        /// <summary>
        /// Setting any toggle rebuilds the filter immediately, even when the value does not change.
        /// </summary>
        public bool FilterAliveMessage
        {
            get
            {
                return this._filter_alive_message;
            }
            set
            {
                this._filter_alive_message = value;
                UpdateFilter();
            }
        }
        public bool FilterLoginLogoutEvents
        {
            get
            {
                return this._filter_login_logout_events;
            }
            set
            {
                this._filter_login_logout_events = value;
                UpdateFilter();
            }
        }
        public bool FilterDomDeviceServiceInfoEvents
        {
            get
            {
                return this._filter_dom_dev_serv_info_events;
            }
            set
            {
                this._filter_dom_dev_serv_info_events = value;
                UpdateFilter();
            }
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Matches case-insensitively within the InnerText of Type, Timestamp and Upgrade. Empty
        /// text replaces _filter with a new Filter before rebuilding.
        /// </summary>
        public void Search(string searchText)
        {
            if (searchText == string.Empty)
            {
                _filter = new Filter<EventViewModel>();
                UpdateFilter();
            }
            else
            {
                _search_filter = new FilterStatement<EventViewModel>(element =>
                    element.Type.InnerText.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Timestamp.InnerText.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Upgrade.InnerText.ToLowerInvariant().Contains(searchText.ToLowerInvariant()));

                UpdateFilter();
            }
        }
        #endregion
    }
}
