using Caliburn.Micro;
using DrareRio.Manager;
using GarmeBex;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// Window of the API request log. GarmeBexHelper hands it every request's submit and response
    /// while it is open and not paused; a submit and its response share a Guid and make one row.
    /// The GET/POST/DELETE/OK check boxes show the rows that ApiLogFilterManager hides by default.
    /// </summary>
    public class APILogViewModel : Screen
    {
        private readonly List<ApiRequestViewModel> _requests = new List<ApiRequestViewModel>();
        private readonly Dictionary<Guid, ApiRequestViewModel> _waitingForResponse = new Dictionary<Guid, ApiRequestViewModel>();

        private string _searchText;
        private bool _paused;
        private bool _filterPopup;

        public APILogViewModel()
        {
            DisplayName = "SOLTEDOR'Ploy - API Log";
            SearchText = string.Empty;
        }

        /// <summary>
        /// Read by the request threads: while true, GarmeBexHelper hands nothing on.
        /// </summary>
        public bool Paused
        {
            get => _paused;
            private set
            {
                _paused = value;
                NotifyOfPropertyChange(nameof(Paused));
                NotifyOfPropertyChange(nameof(PauseText));
            }
        }

        public string PauseText => Paused ? "Resume" : "Pause";

        public string SearchText
        {
            get => _searchText;
            set
            {
                if (string.Equals(_searchText, value, StringComparison.Ordinal))
                {
                    return;
                }

                _searchText = value;
                ApiLogFilterManager.Instance.Search(_searchText);
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public bool FilterPopup
        {
            get => _filterPopup;
            set
            {
                _filterPopup = value;
                NotifyOfPropertyChange(nameof(FilterPopup));
            }
        }

        /// <summary>
        /// Checked shows the GET requests; the manager's flag hides them.
        /// </summary>
        public bool GetFilter
        {
            get => !ApiLogFilterManager.Instance.FilterGet;
            set => SetFilter(() => ApiLogFilterManager.Instance.FilterGet = !value);
        }

        public bool PostFilter
        {
            get => !ApiLogFilterManager.Instance.FilterPost;
            set => SetFilter(() => ApiLogFilterManager.Instance.FilterPost = !value);
        }

        public bool DeleteFilter
        {
            get => !ApiLogFilterManager.Instance.FilterDelete;
            set => SetFilter(() => ApiLogFilterManager.Instance.FilterDelete = !value);
        }

        public bool ResponseOkFilter
        {
            get => !ApiLogFilterManager.Instance.FilterResponseOk;
            set => SetFilter(() => ApiLogFilterManager.Instance.FilterResponseOk = !value);
        }

        /// <summary>
        /// The rows that the filter lets through, oldest first.
        /// </summary>
        public ICollectionView ApiRequestList => CollectionViewSource.GetDefaultView(Requests.ToList());

        public IEnumerable<ApiRequestViewModel> Requests => _requests.Where(ApiLogFilterManager.Instance.Filter);

        /// <summary>
        /// Called on the request's thread; the row is added on the UI thread.
        /// </summary>
        public void Enqueue(IRequest request, TimeSpan elapsed)
        {
            if (request == null)
            {
                return;
            }

            Execute.OnUIThread(() => Add(request, elapsed));
        }

        private void Add(IRequest request, TimeSpan elapsed)
        {
            if (request is RequestSubmit submit)
            {
                var row = new ApiRequestViewModel
                {
                    Method = submit.Verb,
                    Request = submit.Route,
                    Date = submit.Date.ToString("G"),
                    DataPost = submit.Data,
                };
                _requests.Add(row);
                _waitingForResponse[submit.Guid] = row;
            }
            else if (request is RequestResponse response && _waitingForResponse.TryGetValue(response.Guid, out var row))
            {
                _waitingForResponse.Remove(response.Guid);
                row.Result = (int)response.Code;
                row.Data = response.Data;
                row.Duration = elapsed.ToString();
            }

            NotifyOfPropertyChange(nameof(ApiRequestList));
        }

        public void PauseLogs()
        {
            Paused = !Paused;
        }

        public void ClearEventList()
        {
            _requests.Clear();
            _waitingForResponse.Clear();
            NotifyOfPropertyChange(nameof(ApiRequestList));
        }

        public void EnableOrDisableFilterSelector()
        {
            FilterPopup = !FilterPopup;
        }

        /// <summary>
        /// Unchecks the check boxes, so that the default filter applies again.
        /// </summary>
        public void Clear()
        {
            GetFilter = PostFilter = DeleteFilter = ResponseOkFilter = false;
        }

        private void SetFilter(System.Action set)
        {
            set();
            ApiLogFilterManager.Instance.Search(SearchText);
            NotifyOfPropertyChange(string.Empty);
        }
    }

    /// <summary>
    /// One row of the API log: a request and, once it came, its response.
    /// </summary>
    public class ApiRequestViewModel : Screen
    {
        public string Method { get; set; }

        /// <summary>
        /// The response's HTTP code; 0 until the response came.
        /// </summary>
        public int Result { get; set; }

        public string Request { get; set; }
        public string Date { get; set; }
        public string Duration { get; set; }
        public string DataPost { get; set; }
        public string Data { get; set; }
    }
}
