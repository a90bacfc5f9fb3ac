/*
 * Caliburn.Micro screen for a restore popup: it holds the backup path, a success flag, a message
 * and a placeholder visibility, with LoadFile and DoRestore(password) as view actions.
 */
using Caliburn.Micro;
using System.Windows;
using DrareRio.Properties;
using GarmeBex.Tools;

namespace DrareRio.ViewModel.Popups
{
    public class RestorePopupViewModel : Screen
    {
        public string PathToBackup { get; set; } = "";

        public bool Success { get; }

        public string Message { get; set; } = "";

        public Visibility PathPlaceholderVisibility { get; }

        public void LoadFile() { }

        public void DoRestore(string password) { }
    }
}
