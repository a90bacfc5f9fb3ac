/*
 * Models a log of API requests for display. Each row is an ApiRequestViewModel carrying the
 * method, result code, date, duration, request text, posted data, response data and brushes. The
 * log view-model exposes those rows through a collection view. It also holds search text, filter
 * flags for GET, POST, DELETE and OK responses, a filter-popup state, an active-filter count and a
 * pause flag with its button text. RequestPair groups a submitted request with its response, both
 * typed as IRequest.
 */
using Caliburn.Micro;
using GarmeBex;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.ComponentModel;

namespace DrareRio.ViewModel
{
    public class RequestPair
    {
        public IRequest Submit { get; set; }
        public IRequest Response { get; set; }
    }

    public class APILogViewModel : Screen
    {
        public List<ApiRequestViewModel> _ApiRequestList;
        /// <summary>
        /// Get-only, so it can be assigned only from a constructor or initializer. An
        /// ICollectionView wraps a source collection so bound controls can filter and sort over it.
        /// </summary>
        public ICollectionView ApiRequestList { get;}
        private string searchText;

        public string SearchText
        {
            get { return searchText; }
            set 
            { 
                searchText = value;
                // Raised through Caliburn's NotifyOfPropertyChange so that controls bound to
                // SearchText update when it is set from code.
                NotifyOfPropertyChange(() => SearchText);
            }
        }
        public Visibility CancelSearchVisibility { get; }

        public bool FilterPopup { get; set; }
        public int ActiveFilters { get; set; }
        public Visibility ActiveFiltersVisibility { get; }
        public Visibility FilterIco { get; }

        public bool GetFilter { get; set; }
        public bool PostFilter { get; set; }
        public bool DeleteFilter { get; set; }
        public bool ResponseOkFilter { get; set; }

        public bool Paused { get; set; }
        public string PauseText { get; set; }

        public void CancelSearchText()
        {

        }

        public void ClearEventList()
        {

        }

        public void ClearFilter()
        {

        }

        public void PauseLogs()
        {

        }

        public void AddRequest(RequestSubmit submit, RequestResponse response, TimeSpan duration)
        {

        }
        public void EnableOrDisableFilterSelector()
        {

        }

        public void OnSearchTextChanged()
        {

        }

        public void OnGetFilterChanged()
        {

        }

        public void OnPostFilterChanged()
        {

        }

        public void OnDeleteFilterChanged()
        {

        }

        public void OnResponseOkFilterChanged()
        {

        }
    }
    public class ApiRequestViewModel : Screen
    {
        public string Method { get; set; }

        public int Result { get; set; }

        public string Date { get; set; }
        public string Duration { get; set; }
        public string Request { get; set; }
        public string DataPost { get; set; }
        public string Data { get; set; }
        /// <summary>
        /// Brushes for the row's text, fill and border, kept per row.
        /// </summary>
        public SolidColorBrush ForegroundColor { get; set; }
        public SolidColorBrush BackgroundColor { get; set; }
        public SolidColorBrush BorderColor { get; set; }
    }
}
