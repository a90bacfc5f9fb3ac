/*
 * Holds the fields and flags of an instantiation form, while Instantiate calls InstantiateService
 * with no arguments.
 */
using System.Windows;
using Caliburn.Micro;
using GarmeBex;
using DrareRio.Services;
using DrareRio.Views.Dialogs;

namespace DrareRio.ViewModel
{
    public class InstantiateViewModel : Screen
    {
        #region Properties
        public string ObjectNumber { get; set; }
        public string SerialNumber { get; set; }

        public string Result { get;set; }
        public Visibility InstantiateButtonVisibility { get; set; }

        public bool ReadOnly { get; set; }

        public bool IsLoading { get; set; }
        #endregion

        #region Events
        #endregion

        #region Methods
        public void Instantiate()
        {
            // None of this view model's values are passed, so the service works from its own
            // state.
            InstantiateService.Instance.Instantiate();
        }
        #endregion
    }
}
