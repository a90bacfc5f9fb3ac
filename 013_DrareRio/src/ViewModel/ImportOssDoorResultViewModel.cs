/*
 * Holds the texts of an import result dialog. Save hands ResultFileName to ImportOssDoorService,
 * and Finish closes the modal through ScreenManager without saving.
 */
using System.Windows;

using Caliburn.Micro;

using GarmeBex.Helper.OssDoor;

using DrareRio.Entities;
using DrareRio.Services;
using DrareRio.Views.Dialogs;

namespace DrareRio.ViewModel
{
    public class ImportOssDoorResultViewModel : Screen
    {
        #region Properties
        public string ResultImportMsg { get; set; }
        public string MainText { get; set; }
        public string ResultFileName { get; set; }
        #endregion

        #region Methods

        #region Commands
        public void Save()
        {
            // ResultFileName must be set before Save is called, as it is the only input passed.
            ImportOssDoorService.Instance.Save(ResultFileName);
        }
        public void Finish()
        {
            ScreenManager.Instance.CloseModal();
        }
        #endregion


        #endregion
    }
}
