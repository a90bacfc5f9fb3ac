using GarmeBex.Entities;
using System;
using System.Windows;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// Shown after login while the box still takes the default master/master pair: sets a new
    /// password for master. When master is the logged-in user, OnPasswordChanged lets the main
    /// window log out, as a change of one's own password in the user panel does.
    /// </summary>
    public class ChangeMasterPasswordViewModel : Screen
    {
        public const string MASTER = "master";

        public ChangeMasterPasswordViewModel()
        {
            DisplayName = "SOLTEDOR'Ploy - master";
        }

        public event EventHandler OnPasswordChanged;

        public void Accept(string password, string confirm)
        {
            if (string.IsNullOrEmpty(password))
            {
                Tell(Properties.Resources.MsgProvidePassword);
                return;
            }
            if (password != confirm)
            {
                Tell(Properties.Resources.MsgConfirmPassword);
                return;
            }

            GarmeBexHelper.SetUserPassword(MASTER, new UserPassword() { Password = password }, PasswordChanged);
        }

        public void PasswordChanged(Result result)
        {
            if (result == null || !result.Success)
            {
                Tell(string.Format(Properties.Resources.ErrorWithMessage, result?.ErrorReason));
                return;
            }

            TryCloseAsync(true);
            if (GarmeBexHelper.GetUserName() == MASTER)
            {
                Tell(Properties.Resources.MsgPasswordChanged);
                OnPasswordChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        private static void Tell(string message)
        {
            MessageBox.Show(message);
        }
    }
}
