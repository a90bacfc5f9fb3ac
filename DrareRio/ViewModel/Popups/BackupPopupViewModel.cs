/*
 * Collects a password from the view, asks the user for a target file through a save dialog, and
 * hands both to GarmeBexHelper.BackupSoltedorBox. The result's Status string decides Success, and
 * Message gets a localized success or failure text. The screen then closes with
 * TryCloseAsync(true) on every path that gets past the dialog, including exceptions. An empty
 * password shows an error box and leaves the screen open, and cancelling the dialog does nothing.
 */
using Caliburn.Micro;
using DrareRio.Entities;
using DrareRio.Model;
using DrareRio.Properties;
using PropertyNames = DrareRio.Properties.ViewModelPropertyNames.BackupPopupViewModelPropertyNames;
using Microsoft.Win32;
using Seal.Logging;
using System;
using System.Windows;

namespace DrareRio.ViewModel.Popups
{
    public class BackupPopupViewModel : Screen
    {
        #region properties
        //--------------------------------------------------------------------
        // Success Property
        //-------------------------------------------------------------------- 
        private bool _Success;
        public bool Success
        {
            get { return _Success; }
            private set
            {
                if (_Success == value)
                    return;
                _Success = value;
                OnPropertyChanged(PropertyNames.Success);
            }
        }

        //--------------------------------------------------------------------
        // Message Property
        //-------------------------------------------------------------------- 
        private string _Message;
        public string Message
        {
            get { return _Message; }
            set
            {
                // Ordinal comparison skips notification only for exactly the same text, and two
                // nulls count as equal.
                if (string.Equals(_Message, value, StringComparison.Ordinal))
                    return;
                _Message = value;
                OnPropertyChanged(PropertyNames.Message);
            }
        }
        #endregion

        public BackupPopupViewModel()
        {
            // The title is built once, from the localized Backup resource, so it reflects the
            // culture active when the screen is constructed.
            DisplayName = string.Format("SOLTEDOR'Ploy - {0}", Properties.Resources.Backup);
        }

        /// <summary>
        /// Backs up the box into a file chosen by the user
        /// </summary>
        public void DoBackup(string password)
        {
            // A null or empty password never opens the file dialog; the message is stored and
            // shown modally and the screen stays open so the user can retry.
            if (string.IsNullOrEmpty(password))
            {
                Message = Properties.Resources.MsgProvidePassword;
                MessageBox.Show(Message, Properties.Resources.Error, MessageBoxButton.OK);
                return;
            }

            try
            {
                SaveFileDialog dlg = new SaveFileDialog();
                dlg.Filter = "Base64 Files|*.base64|All Files|*.*";
                dlg.DefaultExt = "base64";
                // Default name is the bridge Id, then "_backup_", then today's date as eight
                // digits (year, month, day); DefaultExt appends ".base64" when the user types no
                // extension.
                dlg.FileName = string.Format("{0}_backup_{1}", SoltedorBridgeModel.Instance.Id, DateTime.Today.ToString("yyyyMMdd"));
                // ShowDialog returns a nullable bool, and only true proceeds; on cancel the method
                // returns with Success and Message unchanged.
                if (dlg.ShowDialog() == true)
                {
                    ResultEntity result = GarmeBexHelper.BackupSoltedorBox(password, dlg.FileName);
                    // Any status other than exactly "Success", compared case-sensitively, counts
                    // as failure.
                    Success = result.Status == "Success";

                    if (Success)
                    {
                        Message = Properties.Resources.BackupSavedSuccessfully;
                        Logger.Info(string.Format("Backup saved successfully in file {0}", dlg.FileName));
                        TryCloseAsync(true);
                    }
                    else
                    {
                        Message = string.Format(Properties.Resources.BackupFailed, result.Message);
                        Logger.Error(string.Format("Backup failed: {0}", result.Message));
                        // Both branches close with true, so the caller must read Success and
                        // Message to tell the outcomes apart.
                        TryCloseAsync(true);
                    }
                }
            }
            catch (Exception ex)
            {
                Success = false;
                Message = string.Format(Properties.Resources.BackupFailed, ex.Message);
                // The exception object itself is passed to the logger, while Message carries only
                // its text.
                Logger.Error("Backup failed: ", ex);
                TryCloseAsync(true);
            }
        }
    }
}
