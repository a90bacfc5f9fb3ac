/*
 * Singleton holding the API request log filter: three method toggles (GET, POST, DELETE), a
 * response-ok toggle, and a free-text search. Every setter and every Search call end in
 * UpdateFilter, so the exposed Filter is rebuilt right after each change.
 */
using DrareRio.ViewModel;
using ExpressionBuilder.Generics;
using System;
using System.Linq;

namespace DrareRio.Manager
{
    public partial class ApiLogFilterManager
    {
        #region Singleton
        /// <summary>
        /// The explicit static constructor keeps the type from being marked beforefieldinit, so
        /// instance is created on the first use of the class.
        /// </summary>
        static ApiLogFilterManager()
        { }

        private static readonly ApiLogFilterManager instance = new ApiLogFilterManager();

        public static ApiLogFilterManager Instance
        {
            get { return instance; }
        }
        #endregion

        #region Public properties
        public Filter<ApiRequestViewModel> Filter { get { return _filter; } }
        /// <summary>
        /// Each assignment rebuilds the filter at once, even when the value is unchanged.
        /// </summary>
        public bool FilterGet
        {
            get { return _filter_get; }
            set
            {
                _filter_get = value;
                UpdateFilter();
            }
        }

        public bool FilterPost
        {
            get { return _filter_post; }
            set
            {
                _filter_post = value;
                UpdateFilter();
            }
        }

        public bool FilterDelete
        {
            get { return _filter_delete; }
            set
            {
                _filter_delete = value;
                UpdateFilter();
            }
        }
        public bool FilterResponseOk
        {
            get { return _filter_response_ok; }
            set
            {
                _filter_response_ok = value;
                UpdateFilter();
            }
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Matches case-insensitively as a substring of Method, Uri or the Timestamp's ToString
        /// text, so "post" finds "POST". The empty string instead replaces _filter with a new
        /// Filter before rebuilding.
        /// </summary>
        public void Search(string searchText)
        {
            if (searchText == string.Empty)
            {
                _filter = new Filter<ApiRequestViewModel>();
                UpdateFilter();
            }
            else
            {
                // The statement captures searchText, so the text is lowercased again for every
                // element tested.
                _search_filter = new FilterStatement<ApiRequestViewModel>(element =>
                    element.Method.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Uri.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Timestamp.ToString().ToLowerInvariant().Contains(searchText.ToLowerInvariant()));

                UpdateFilter();
            }
        }
        #endregion
    }
}
