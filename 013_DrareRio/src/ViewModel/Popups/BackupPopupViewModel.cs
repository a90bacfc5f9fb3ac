using Caliburn.Micro;
using System.Windows;

namespace DrareRio.ViewModel.Popups
{
    /// <summary>
    /// Dynamic object used in a popup showing different backup steps. It takes the password to crypt the backup, do a zip archive then move the archive in an useraccessible directory.
    /// </summary>
    public class BackupPopupViewModel : Screen
    {
        public bool Success { get; }

        public string Message { get; set; }

        /// <summary>
        /// The password is used to encrypt the backup before it is archived.
        /// </summary>
        public void DoBackup(string password) { }
    }
}
