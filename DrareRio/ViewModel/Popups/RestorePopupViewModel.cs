/*
 * Backs a restore popup that lets the user pick a backup file and restore it with a password.
 * LoadFile stores the chosen path in PathToBackup, which also drives the placeholder visibility.
 * DoRestore then reads that file as text and sends it with the password to
 * GarmeBexHelper.RestoreSoltedorBox. A "Success" status sets Success and closes the popup. Other
 * outcomes leave it open and show the error.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Model;
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using Microsoft.Win32;
using Seal.Logging;

namespace DrareRio.ViewModel.Popups
{
    public class RestorePopupViewModel : Screen
    {
        #region Properties

        string pathToBackup;
        bool success;
        string message;

        public RestorePopupViewModel()
        {
            DisplayName = $"SOLTEDOR'Ploy - {Properties.Resources.Restore}";
        }


        public string PathToBackup
        {
            get { return pathToBackup; }
            set
            {
                // Assigning an ordinally equal value raises no notifications.
                if (string.Equals(pathToBackup, value, StringComparison.Ordinal))
                {
                    return;
                }
                pathToBackup = value;

                // PathPlaceholderVisibility is computed from PathToBackup, so it must be
                // re-notified whenever the path changes.
                NotifyOfPropertyChange(()=> PathPlaceholderVisibility);
                NotifyOfPropertyChange(() => PathToBackup);
                
            }
        }

        public bool Success
        {
            get { return success; }
            // Only DoRestore sets this property.
            private set
            {
                if (success == value)
                {
                    return;
                }

                success = value;
                NotifyOfPropertyChange(() => Success);
            }
        }

        public string Message
        {
            get { return message; }
            set
            {
                if (string.Equals(message, value, StringComparison.Ordinal))
                    return;
                message = value;

                NotifyOfPropertyChange(() => Message);
            }
        }

        public Visibility PathPlaceholderVisibility
        {
            get
            {
                // Hidden rather than Collapsed keeps the placeholder's layout space.
                if (!string.IsNullOrEmpty(PathToBackup))
                {
                    return Visibility.Hidden;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        #endregion Properties

        #region Actions

        public void LoadFile()
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();

            openFileDialog.Filter = "Base64 Files|*.base64|All Files|*.*";
            openFileDialog.DefaultExt = "base64";


            bool? result = openFileDialog.ShowDialog();

            // ShowDialog returns true only when the user confirms a file. Cancelling gives false.
            if (result == true)
            {
                PathToBackup = openFileDialog.FileName;
            }
            else
            {
                Message = string.Format(Properties.Resources.RestoreFileNoExist, openFileDialog.FileName);
                // log sample -> The file {0} for restore does not exist !
                Logger.Error($"The file {openFileDialog.FileName} for restore does not exist !");
                // After the message and log entry are recorded, the popup closes.
                TryCloseAsync(true);
            }

        }

        public void DoRestore(string password)
        {
            // Both guards run before the file is touched. Message is assigned inside the call so
            // that bound text shows the same prompt as the box.
            if (string.IsNullOrEmpty(PathToBackup))
            {
                MessageBox.Show(Message = Properties.Resources.PleaseSelectFile, Properties.Resources.Error,
                    MessageBoxButton.OK);
                return;
            }

            if (string.IsNullOrEmpty(password))
            {
                MessageBox.Show(Message = Properties.Resources.MsgProvidePassword, Properties.Resources.Error,
                    MessageBoxButton.OK);
                return;
            }

            try
            {
                using StreamReader sr = new StreamReader(PathToBackup);
                // The file is read as text and passed on unchanged as the bundle. No decoding
                // happens here.
                string backupBase64 = sr.ReadToEnd();

                var restoreResult = GarmeBexHelper.RestoreSoltedorBox(new SoltedorBoxBackup
                {
                    Password = password,
                    Bundle = backupBase64
                });

                // Only the exact, case-sensitive status "Success" counts. Any other status,
                // including a differently cased one, is treated as a failure.
                Success = restoreResult.Status == "Success";
                if (Success)
                {
                    Message = Properties.Resources.MsgBridgeRestoreSuccess;
                    Logger.Info($"Restore successful from file {PathToBackup}");
                    // The popup closes only on success. After a failure it stays open so the user
                    // can retry.
                    TryCloseAsync(true);
                }
                else
                {
                    MessageBox.Show(string.Format(Properties.Resources.ErrorRestore, restoreResult.Message));
                    Logger.Error($"Restore failed: {restoreResult.Message}");
                }
            }
            catch (Exception e)
            {
                // Errors from reading the file or from the helper also reset Success. They are
                // shown to the user and logged instead of being rethrown.
                Success = false;
                MessageBox.Show(string.Format(Properties.Resources.ErrorRestore, e.Message));
                Logger.Error("Restore failed: ", e);
            }
        }
        #endregion Actions
    }
}
