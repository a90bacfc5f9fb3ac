/*
 * Drives a login screen backed by persisted application settings that keep two parallel lists,
 * saved addresses and saved user names, with SelectedSave indexing both. The constructor migrates
 * and seeds those settings, then preloads Ip and User from the selected entry. Login checks the
 * input, runs a connection test on a background task while IsLoading is true, and on success
 * stores the address and user pair and closes the screen. On failure it sets a localized ErrorMsg,
 * which also drives ErrorVisibility. The other public methods open modal dialogs through
 * NavManager or pass a chosen door file to DoorsManager.
 */
using DrareRio.LoggerHelper;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.ViewModel.Popups;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Media;
using System.Threading.Tasks;
using System.Windows.Data;
using System.ComponentModel;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// DisplayName, OnPropertyChanged and TryCloseAsync are inherited from Screen; every setter
    /// here raises a change notification only when the value actually differs.
    /// </summary>
    public class LoginViewModel : Screen
    {
        #region CTOR
        public LoginViewModel()
        {
            // Upgrade migrates user settings stored earlier, and the flag is then cleared and
            // saved so the migration runs only while the flag is still true.
            if (DrareRio.Properties.Settings.Default.UpdateSettings == true)
            {
                DrareRio.Properties.Settings.Default.Upgrade();
                DrareRio.Properties.Settings.Default.UpdateSettings = false;
                DrareRio.Properties.Settings.Default.Save();
            }

            // When no addresses are saved, both lists are replaced with one default entry at index
            // 0, so the indexed reads below cannot run on an empty list.
            if (DrareRio.Properties.Settings.Default.IPs == null || DrareRio.Properties.Settings.Default.IPs.Count < 1)
            {
                DrareRio.Properties.Settings.Default.IPs = new System.Collections.Specialized.StringCollection();
                DrareRio.Properties.Settings.Default.Users = new System.Collections.Specialized.StringCollection();

                DrareRio.Properties.Settings.Default.IPs.Add("192.168.1.1");
                DrareRio.Properties.Settings.Default.Users.Add("master");
                DrareRio.Properties.Settings.Default.SelectedSave = 0;

                DrareRio.Properties.Settings.Default.Save();
            }

            DisplayName = "Deploy Tool - by Contoso Systems";
            // SelectedSave must be a valid index into both IPs and Users, or these indexers throw.
            Ip = DrareRio.Properties.Settings.Default.IPs[DrareRio.Properties.Settings.Default.SelectedSave];
            User = DrareRio.Properties.Settings.Default.Users[DrareRio.Properties.Settings.Default.SelectedSave];

            IsLoading = false;
        }
        #endregion CTOR

        #region Properties

        #region Public properties

        public string Ip
        {
            get { return _ip; }
            set
            {
                // An ordinal comparison means a change in case alone still counts as a change and
                // raises a notification.
                if (string.Equals(_ip, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _ip = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Ip)));
            }
        }

        public string User
        {
            get { return _user; }
            set
            {
                if (string.Equals(_user, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _user = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(User)));
            }
        }

        public string Password
        {
            get { return _password; }
            // The setter is private, so Login is the only place that sets Password, from the
            // argument it is given.
            private set
            {
                if (string.Equals(_password, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _password = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Password)));
            }
        }

        public string ErrorMsg
        {
            get { return _errorMsg; }
            private set
            {
                if (string.Equals(_errorMsg, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _errorMsg = value;
                // ErrorVisibility is computed from ErrorMsg, so its change must be raised here as
                // well, or the bound error element would not appear or hide.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ErrorVisibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ErrorMsg)));
            }
        }

        public bool ConnectionSuccess
        {
            get { return _connectionSuccess; }
            private set
            {
                if (this._connectionSuccess == value) return;
                this._connectionSuccess = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConnectionSuccess)));
            }
        }

        public bool SaveConfig
        {
            get { return _saveconfig; }
            set
            {
                if (_saveconfig == value) return;
                _saveconfig = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SaveConfig)));
            }
        }

        public Visibility ErrorVisibility
        {
            get
            {
                // Hidden, not Collapsed, keeps the space for the error area reserved in the
                // layout, so the form does not shift when a message appears.
                if (string.IsNullOrEmpty(ErrorMsg))
                    return Visibility.Hidden;
                else
                    return Visibility.Visible;
            }
        }

        public List<string> IPs
        {
            // Each read builds a new list copy, and no notification is raised for it, so bindings
            // see new addresses only when they read the property again.
            get { return DrareRio.Properties.Settings.Default.IPs.Cast<string>().ToList(); }
        }

        public ICollectionView SavedUsernameList
        {
            get
            {
                // Returns the default view WPF keeps for the Users collection, so every binding to
                // that collection shares one current item.
                return CollectionViewSource.GetDefaultView(DrareRio.Properties.Settings.Default.Users);
            }
        }

        public string SelectedSavedUsername
        {
            get { return _savedUsername; }
            set
            {
                if (string.Equals(_savedUsername, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _savedUsername = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedSavedUsername)));
            }
        }

        public string SoftwareVersion
        {
            get { return string.Format("v {0}", Assembly.GetExecutingAssembly().GetName().Version); }
        }

        public DrawingBrush Flag
        {
            get
            {
                // Any culture not listed falls back to the same flag as en-US.
                switch (DrareRio.Properties.Resources.Culture.Name)
                {
                    case "en-US":
                        return DrareRio.Resources.Icons.FlagUK;
                    case "fr-FR":
                        return DrareRio.Resources.Icons.FlagFR;
                    case "de-DE":
                        return DrareRio.Resources.Icons.FlagDE;
                    case "nl-NL":
                        return DrareRio.Resources.Icons.FlagNL;
                    default:
                        return DrareRio.Resources.Icons.FlagUK;
                }
            }
        }

        public bool IsLoading
        {
            get { return _IsLoading; }
            set
            {
                if (this._IsLoading == value) return;
                this._IsLoading = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }

        #endregion Public properties

        #endregion Properties

        #region Command

        /// <summary>
        /// Checks stop at the first empty field, in the order address, user, password, so only one
        /// message is shown at a time.
        /// </summary>
        public async void Login(string pwd)
        {
            var result = GarmeBexHelper.ConnectionResult.UNKNOWN;

            // Clearing the old error and success flag first means a failed attempt never shows a
            // stale message or a leftover success.
            ErrorMsg = string.Empty;
            ConnectionSuccess = false;
            this.Password = pwd;

            if (string.IsNullOrEmpty(Ip))
            {
                ErrorMsg = Properties.Resources.EnterSoltedorBridgeIp;
                return;
            }
            if (string.IsNullOrEmpty(User))
            {
                ErrorMsg = Properties.Resources.EnterUsername;
                return;
            }
            if (string.IsNullOrEmpty(Password))
            {
                ErrorMsg = Properties.Resources.EnterPassword;
                return;
            }

            IsLoading = true;
            // The test runs on the thread pool so the window stays responsive, and IsLoading is
            // cleared as soon as it returns, whatever the result.
            result = await Task.Run(() => GarmeBexHelper.TestConnection(Ip, User, Password));
            IsLoading = false;

            if (result == GarmeBexHelper.ConnectionResult.SUCCESS) //Login success 
            {
                LoginLog.Success(Ip, User);

                ConnectionSuccess = true;

                // A new address is appended to both lists to keep them aligned: with two saved
                // entries it lands at index 2 and SelectedSave becomes 2. A known address is
                // selected instead, and its stored user is overwritten.
                if (DrareRio.Properties.Settings.Default.IPs.Contains(Ip) == false)
                {
                    DrareRio.Properties.Settings.Default.IPs.Add(Ip);
                    DrareRio.Properties.Settings.Default.Users.Add(User);
                    DrareRio.Properties.Settings.Default.SelectedSave = DrareRio.Properties.Settings.Default.IPs.Count - 1;
                }
                else
                {
                    DrareRio.Properties.Settings.Default.SelectedSave = DrareRio.Properties.Settings.Default.IPs.IndexOf(Ip);
                    DrareRio.Properties.Settings.Default.Users[DrareRio.Properties.Settings.Default.IPs.IndexOf(Ip)] = User;

                }
                DrareRio.Properties.Settings.Default.Save();

                // Closes the screen with a result of true so the caller can tell that the login
                // succeeded.
                await TryCloseAsync(true);
            }
            else
            {
                LoginLog.Failed(Ip, User);
                // Results other than BAD_LOGIN and TIMEOUT, such as UNKNOWN, are logged as
                // failures but leave ErrorMsg empty, so no message is shown.
                if (result == GarmeBexHelper.ConnectionResult.BAD_LOGIN)
                {
                    ErrorMsg = Properties.Resources.BadLogin;
                }
                else if (result == GarmeBexHelper.ConnectionResult.TIMEOUT)
                {
                    ErrorMsg = Properties.Resources.SoltedorBridgeNotReachable;
                }
            }
        }
        #endregion Command

        /// <summary>
        /// Logs out the current session, closes the shared connection, and starts a new process of
        /// the application's executable.
        /// </summary>
        private void Logout()
        {
            LoginLog.Logout(SoltedorBridgeModel.Instance.Host, SoltedorBridgeModel.Instance.UserName);
            SoltedorBridgeModel.Instance.CloseConnection();
            Process.Start(Application.ResourceAssembly.Location);
        }

        #region Public methods

        public void ConfigureRFNM()
        {
            // The view model is disposed once the dialog has closed.
            using (ConfigureRFNMViewModel context = new ConfigureRFNMViewModel())
            {
                // ShowDialog returns only after the dialog closes, and the using block then
                // disposes the view model.
                NavManager.Instance.ShowDialog(context);
            }
        }

        public void Language()
        {
            ChangeLanguagePopupViewModel vm = new ChangeLanguagePopupViewModel();
            var result = Manager.NavManager.Instance.ShowDialog(vm);
            // The dialog result is a nullable bool, so only an explicit true leads to the logout
            // and restart; cancelling or closing the dialog does nothing.
            if (result.HasValue && result.Value)
            {
                Logout();
                // The close is started without being awaited; the discard simply drops the
                // returned task.
                _ = TryCloseAsync();
            }
        }

        public void SelectDoorFile()
        {
            // The filter lists CSV files first, so the dialog opens showing only CSV files.
            var dlg = new OpenFileDialog();
            dlg.Filter = "CSV files|*.csv|All Files|*.*";
            dlg.DefaultExt = "csv";
            var result = dlg.ShowDialog();
            // If the dialog is cancelled, DoorsManager keeps its current file.
            if (result == true)
            {
                Seal.Logging.Logger.Info(String.Format("Load door configuration from file: {0}", dlg.FileName));
                // FileName is set before Refresh is called, so the refresh runs with the newly
                // chosen path.
                DoorsManager.Instance.FileName = dlg.FileName;
                DoorsManager.Instance.Refresh();
            }
        }

        public void ChangeLanguage()
        {
            // Simply forwards to Language, so both names open the same dialog and follow the same
            // restart path.
            Language();
        }

        #endregion Public methods

        #region Private Attributes
        /// <summary>
        /// Backing fields for the notifying properties above.
        /// </summary>
        private string _ip;
        private string _user;
        private string _password;
        private string _errorMsg;
        private bool _connectionSuccess;
        private bool _saveconfig;
        private string _savedUsername;
        private bool _IsLoading;
        #endregion Private Attributes
    }
}
