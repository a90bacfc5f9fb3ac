using System.Collections.Generic;
using DrareRio.ViewModel;
using ExpressionBuilder.Common;
using ExpressionBuilder.Generics;
using ExpressionBuilder.Operations;

namespace DrareRio.Manager
{
    /// <summary>
    /// Object that keeps filters for Api requests data grid
    /// </summary>
    public class ApiLogFilterManager
    {
        /// <summary>
        /// Created lazily on first access to Instance; every caller after that shares the same
        /// filter state.
        /// </summary>
        private static ApiLogFilterManager _instance;

        /// <summary>
        /// Instance of <see cref="ApiLogFilterManager"/>
        /// </summary>
        public static ApiLogFilterManager Instance => _instance ?? (_instance = new ApiLogFilterManager());

        //List of all available filters
        private Dictionary<string, FilterStatement<ApiRequestViewModel>> _itemFilterList;

        /// <summary>
        /// Constructor initializes <see cref="Filter"/> containing all building filter statements.
        /// Creates a list of filters of type <see cref="FilterStatement{T}"/>.
        /// </summary>
        public ApiLogFilterManager()
        {
            Filter = new Filter<ApiRequestViewModel>();
            // All four flags start true, so GET, POST and DELETE requests and 200 responses are
            // hidden until the user turns a flag off.
            FilterGet = true;
            FilterPost = true;
            FilterDelete = true;
            FilterResponseOk = true;

            //List of filters
            _itemFilterList = new Dictionary<string, FilterStatement<ApiRequestViewModel>>
            {
                //Requests
                { "Request", new FilterStatement<ApiRequestViewModel> { PropertyId = "Request", Operation = Operation.Contains } },
            };
        }

        /// <summary>
        /// Object containing all building filter statements for Api Request data grid.
        /// Can be used in <see cref="IDataBaseContext.Filter{TEntity}"/> to filter the results.
        /// <example>var result = db.Filter(ApiLogFilterManager.Instance.Filter)</example>.
        /// </summary>
        /// <seealso cref="Filter"/>
        public ExpressionBuilder.Generics.Filter<ApiRequestViewModel> Filter { get; private set; }
        public bool FilterGet { get; set; }
        public bool FilterPost { get; set; }
        public bool FilterDelete { get; set; }
        public bool FilterResponseOk { get; set; }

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

            // A true flag hides rows, because it adds a NotEqualTo statement that excludes the
            // matching method.
            if (FilterGet)
            {
                Filter.By("Method", Operation.NotEqualTo, "GET");
            }

            if (FilterPost)
            {
                Filter.By("Method", Operation.NotEqualTo, "POST");
            }

            if (FilterDelete)
            {
                Filter.By("Method", Operation.NotEqualTo, "DELETE");
            }

            if (FilterResponseOk)
            {
                // Result is compared with the integer 200, so the property must hold a number, not
                // the text "200".
                Filter.By("Result", Operation.NotEqualTo, 200);
            }

            // With a null or empty search text, only the flag statements stay in the filter.
            if (string.IsNullOrEmpty(searchText))
            {
                return;
            }

            foreach (var filter in _itemFilterList.Values)
            {
                // Each searchable property is tested with Contains and joined by Or, so a row
                // needs to match the text in only one of them.
                Filter.By(filter.PropertyId, filter.Operation, searchText, null, Connector.Or);
            }
        }
    }
}
