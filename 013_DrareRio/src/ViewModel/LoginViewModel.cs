/*
 * Backs the login screen. Login takes the password as an argument and asks GarmeBex.Default to
 * connect to Ip as User and obtain an API key. On success it opens MainViewModel and closes this
 * screen after a delay. On failure it puts a message into ErrorMsg, which drives ErrorVisibility,
 * and clears IsLoading so the form can be used again. Picking a saved username copies it into
 * User.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net.NetworkInformation;
using System.Threading.Channels;
using System.Windows;
using System.Windows.Media;

using Caliburn.Micro;

using GarmeBexHelper;
using GarmeBexHelper.Caliburn;


using DrareRio.Entities;
using DrareRio.Enums;
using DrareRio.Interfaces;
using DrareRio.Services;


namespace DrareRio.ViewModel
{
    public class LoginViewModel : Screen
    {
        #region Fields
        #endregion

        #region Constructors
        #endregion

        #region Properties

        public string Ip { get; set; }
        public string User { get; set; }
        public string Password { get; }
        public string ErrorMsg { get; private set; }
        public bool ConnectionSuccess { get; }
        public bool SaveConfig { get; set; }

        /// <summary>
        /// Derived from ErrorMsg, so it has no change event of its own; code that changes ErrorMsg
        /// notifies ErrorVisibility by hand.
        /// </summary>
        public Visibility ErrorVisibility => string.IsNullOrEmpty(ErrorMsg) ? Visibility.Collapsed : Visibility.Visible;
        public List<string> IPs { get; }
        public ICollectionView SavedUsernameList { get; }

        public string SelectedSavedUsername
        {
            get
            {
                // The getter always returns null; only the setter has an effect.
                return null;
            }
            set
            {
                // A null value, such as a cleared selection, is ignored so User keeps its text.
                if (value == null) return;
                User = value;
                NotifyOfPropertyChange(() => User);
            }
        }

        public string SoftwareVersion { get; }
        public DrawingBrush Flag { get; }
        public bool IsLoading { get; set; }
        #endregion

        #region Event Handlers
        #endregion

        #region Methods

        public async void Login(string pwd)
        {
            IsLoading = true;

            // True only for the user demoUser on one of two fixed hosts; any other combination
            // sets it false.
            SaveConfig = User == "demoUser" && (Ip == "demo.example" || Ip == "203.0.113.13");

            ErrorMsg = string.Empty;
            NotifyOfPropertyChange(() => ErrorVisibility);

            // The result is matched against the ConnectionResult cases below; a result matching
            // none of them leaves ErrorMsg empty and IsLoading true.
            var connection = await GarmeBex.Default.ConnectAndGetApiKey(Ip, User, pwd);
            if (connection is ConnectionResult.ConnectionSuccess)
            {
                // IsLoading stays true on this path; after 2000 ms the main view opens and this
                // screen closes.
                await TaskHelper.DelayTask(() =>
                {
                    new MainViewModel().Show();
                    this.TryClose();
                }, 2000);
            }
            else if (connection is ConnectionResult.ApiKeyFailed t)
            {
                ErrorMsg = $"Error while connection to the device please try again. {t?.Error?.Message}";
                // Only this failure case calls Logout before releasing the form; the
                // ConnectionFailed case below does not.
                await GarmeBex.Default.Logout();
                IsLoading = false;
            }
            else if (connection is ConnectionResult.ConnectionFailed n)
            {
                ErrorMsg = $"Error while connection to the device please try again. {n?.Error?.Message}";
                IsLoading = false;
            }

            // Raised after every outcome so the error text shows or hides to match the new
            // ErrorMsg.
            NotifyOfPropertyChange(() => ErrorVisibility);

        }

        public void ConfigureRFNM()
        {
        }

        public void Language()
        {

        }

        public void SelectDoorFile()
        {
        }

        public void ChangeLanguage() { }
        #endregion
    }
}
