using System.Collections.Generic;
using DrareRio.ViewModel;
using ExpressionBuilder.Common;
using ExpressionBuilder.Generics;
using ExpressionBuilder.Operations;

namespace DrareRio.Manager
{
    /// <summary>
    /// Object that keeps filters for eventlog data grid
    /// </summary>
    public class EventsFilterManager
    {
        private static EventsFilterManager _instance;

        /// <summary>
        /// Instance of <see cref="EventsFilterManager"/>
        /// </summary>
        public static EventsFilterManager Instance => _instance ?? (_instance = new EventsFilterManager());

        //List of all available filters
        private Dictionary<string, FilterStatement<EventViewModel>> _itemFilterList;

        /// <summary>
        /// Constructor initializes <see cref="Filter"/> containing all building filter statements.
        /// Creates a list of filters of type <see cref="FilterStatement{T}"/>.
        /// </summary>
        public EventsFilterManager()
        {
            // Created once per instance, so readers of Filter always get the same object, and it
            // is rebuilt in place.
            Filter = new Filter<EventViewModel>();
            // All three flags start true, so alive, login/logout and service-info events stay
            // hidden until the user turns a flag off.
            FilterAliveMessage = true;
            FilterLoginLogoutEvents = true;
            FilterSoltedorDeviceServiceInfoEvents = true;

            //List of filters
            _itemFilterList = new Dictionary<string, FilterStatement<EventViewModel>>
            {
                //Devices
                { "Device", new FilterStatement<EventViewModel> { PropertyId = "Device", Operation = Operation.Contains } },
                { "DoorName", new FilterStatement<EventViewModel> { PropertyId = "DoorName", Operation = Operation.Contains } },
                { "What", new FilterStatement<EventViewModel> { PropertyId = "What", Operation = Operation.Contains } },
                { "Details", new FilterStatement<EventViewModel> { PropertyId = "Details", Operation = Operation.Contains } },
            };
        }

        /// <summary>
        /// Object containing all building filter statements for eventlog data grid.
        /// Can be used in <see cref="IDataBaseContext.Filter{TEntity}"/> to filter the results.
        /// <example>var result = db.Filter(EventsFilterManager.Instance.Filter)</example>.
        /// </summary>
        /// <seealso cref="Filter"/>
        public ExpressionBuilder.Generics.Filter<EventViewModel> Filter { get; private set; }
        public bool FilterAliveMessage { get; set; }
        public bool FilterLoginLogoutEvents { get; set; }
        public bool FilterSoltedorDeviceServiceInfoEvents { get; set; }

        /// <summary>
        /// Method builds the filter statement
        /// </summary>
        /// <param name="searchText">Pattern that has to be sought in all listed searchable items</param>
        public void Search(string searchText)
        {
            // Clear first, because Search rebuilds every statement from the current flags and text
            // each time it runs.
            Filter.Clear();

            Filter.StartGroup();

            // A true flag hides rows, because it adds a NotEqualTo statement on What for that
            // event name.
            if (FilterAliveMessage)
            {
                Filter.By("What", Operation.NotEqualTo, "SoltedorBoxAlive");
            }

            if (FilterLoginLogoutEvents)
            {
                Filter.By("What", Operation.NotEqualTo, "SoltedorDeviceLoginLogoutOk");
            }

            if (FilterSoltedorDeviceServiceInfoEvents)
            {
                Filter.By("What", Operation.NotEqualTo, "SoltedorDeviceServiceInfo");
            }

            // With a null or empty search text, only the event-type exclusions apply.
            if (string.IsNullOrEmpty(searchText))
            {
                return;
            }

            foreach (var filter in _itemFilterList.Values)
            {
                // The search text is tested with Contains in Device, DoorName, What and Details,
                // joined by Or, so a match in any one of them is enough.
                Filter.By(filter.PropertyId, filter.Operation, searchText, null, Connector.Or);
            }
        }
    }
}
