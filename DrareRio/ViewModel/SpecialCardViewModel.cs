/*
 * Edits three card identifiers (master, online, battery) stored on the backend through
 * GarmeBexHelper. The window-loaded command fetches the current values and subscribes to the
 * EventsManager tag-refused event; the unloaded command removes that handler, so both commands
 * must run as a pair. The auto-detect toggles allow at most one to be on: while it is on, the next
 * refused tag id is written into that card field and every toggle is cleared. Submit and Delete
 * both send a SpecialCard through SetSpecialCard and share one result handler, which re-reads the
 * values on success and reports the outcome in a message box.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Manager;
using DrareRio.Properties;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using Prism.Commands;
using DrareRio.Events;
using DrareRio.Resources;
using DrareRio.Model;
using System;
using Seal.Logging;

namespace DrareRio.ViewModel
{
    public class SpecialCardViewModel : Screen
    {
        /// <summary>
        /// Backing flags for the auto-detect toggles. DisableAutoDetect writes them directly,
        /// bypassing the setters, so whoever calls it must raise change notifications afterwards.
        /// </summary>
        private bool _autoDetectOnlineCardIsChecked;
        private bool _autoDetectBatteryCardIsChecked;
        private bool _autoDetectMasterCardIsChecked;

        /// <summary>
        /// Built in the constructor and bound to the window's load and unload so that fetching and
        /// event subscription follow the window's lifetime.
        /// </summary>
        private ICommand _windowLoadedCommand;
        private ICommand _windowUnloadedCommand;

        public SpecialCardViewModel()
        {
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            WindowUnloadedCommand = new DelegateCommand(OnWindowUnloaded);
            IsLoading = false;
        }

        #region Properties
        public ICommand WindowLoadedCommand
        {
            get { return _windowLoadedCommand; }
            private set
            {
                if (Equals(_windowLoadedCommand, value))
                    return;
                _windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        public ICommand WindowUnloadedCommand
        {
            get { return _windowUnloadedCommand; }
            private set
            {
                if (Equals(_windowUnloadedCommand, value))
                    return;
                _windowUnloadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowUnloadedCommand)));
            }
        }

        private string _master_card;
        public string Master_card
        {
            get { return _master_card; }
            set
            {
                // Ordinal comparison: a change in case alone still notifies, and null compared
                // with null counts as unchanged.
                if (string.Equals(_master_card, value, StringComparison.Ordinal))
                    return;

                _master_card = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Master_card)));
            }
        }

        private string _online_card;
        public string Online_card
        {
            get { return _online_card; }
            set
            {
                if (string.Equals(_online_card, value, StringComparison.Ordinal))
                    return;

                _online_card = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Online_card)));
            }
        }

        private string _battery_card;
        public string Battery_card
        {
            get { return _battery_card; }
            set
            {
                if (string.Equals(_battery_card, value, StringComparison.Ordinal))
                    return;

                _battery_card = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Battery_card)));
            }
        }

        public System.Windows.Media.SolidColorBrush ToggleColorMasterCard
        {
            get
            {
                // Green while this toggle is on; otherwise the theme colour.
                return _autoDetectMasterCardIsChecked ? MyColors.Green_007E2E : MyColors.Third;
            }
        }

        public System.Windows.Media.SolidColorBrush ToggleColorOnlineCard
        {
            get
            {
                return _autoDetectOnlineCardIsChecked ? MyColors.Green_007E2E : MyColors.Third;
            }
        }

        public System.Windows.Media.SolidColorBrush ToggleColorBatteryCard
        {
            get
            {
                return _autoDetectBatteryCardIsChecked ? MyColors.Green_007E2E : MyColors.Third;
            }
        }

        public bool AutoDetectMasterCardIsChecked
        {
            get
            {
                return _autoDetectMasterCardIsChecked;
            }
            set
            {
                if (_autoDetectMasterCardIsChecked == value)
                    return;

                // Clearing all three flags first is what keeps at most one toggle on: setting true
                // turns the other two off, and setting false leaves all off.
                DisableAutoDetect();

                _autoDetectMasterCardIsChecked = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ToggleColorMasterCard)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AutoDetectMasterCardIsChecked))); 
                // An empty property name tells bindings that every property changed. This is
                // needed because the other two flags and their colours were changed through their
                // fields without any notification of their own.
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public bool AutoDetectOnlineCardIsChecked
        {
            get
            {
                return _autoDetectOnlineCardIsChecked;
            }
            set
            {
                if (_autoDetectOnlineCardIsChecked == value)
                    return;

                DisableAutoDetect();

                _autoDetectOnlineCardIsChecked = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ToggleColorOnlineCard)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AutoDetectOnlineCardIsChecked)));
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public bool AutoDetectBatteryCardIsChecked
        {
            get
            {
                return _autoDetectBatteryCardIsChecked;
            }
            set
            {
                if (_autoDetectBatteryCardIsChecked == value)
                    return;

                DisableAutoDetect();

                _autoDetectBatteryCardIsChecked = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ToggleColorBatteryCard)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AutoDetectBatteryCardIsChecked)));
                NotifyOfPropertyChange(string.Empty);
            }
        }

        bool _isLoading = false;
        /// <summary>
        /// Set true by Submit while its save is pending and cleared when the result arrives; Delete
        /// does not set it.
        /// </summary>
        public bool IsLoading
        {
            get { return _isLoading; }
            set
            {

                if (_isLoading == value)
                    return;

                _isLoading = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }
        #endregion

        #region Methods

        public void OnWindowLoaded()
        {
            // Fetch the stored values first, then start listening for refused tags so auto-detect
            // can fill fields.
            GarmeBexHelper.GetSpecialCard(DisplaySpecialCard);

            EventsManager.Instance.TagRefusedEventReceived += TagRefusedEvent;
        }

        public void OnWindowUnloaded()
        {
            // Without this removal the EventsManager singleton would keep a reference to this
            // instance and keep writing into its fields after the window closes.
            EventsManager.Instance.TagRefusedEventReceived -= TagRefusedEvent;
        }

        void DisplaySpecialCard(SpecialCard specialcard)
        {
            // A null reply leaves the current fields untouched.
            if (specialcard == null)
                return;

            Master_card = specialcard.Master_card;
            Online_card = specialcard.Online_card;
            Battery_card = specialcard.Battery_card;
        }
        public void Submit()
        {
            // Sends the fields exactly as they are, including null or empty strings; validation is
            // left to the backend.
            SpecialCard specialcard = new SpecialCard();
            specialcard.Master_card = Master_card;
            specialcard.Online_card = Online_card;
            specialcard.Battery_card = Battery_card;
            IsLoading = true;
            GarmeBexHelper.SetSpecialCard(specialcard, GetResultSetSpecialCard);
        }

        void GetResultSetSpecialCard(Result result)
        {
            IsLoading = false;
            // A null result gets a specific message when the master card field is empty and a
            // generic error otherwise.
            if (result == null)
            {
                if(string.IsNullOrEmpty(Master_card))
                    MessageBox.Show(Properties.Resources.ErrorEmptyMarterCard);

                else
                    MessageBox.Show(Properties.Resources.Error);

            }

            else
            {
                if (result.Success)
                {
                    // Re-reads the stored values so the fields show what the backend actually
                    // kept.
                    GarmeBexHelper.GetSpecialCard(DisplaySpecialCard);
                    MessageBox.Show(Properties.Resources.Success);
                }

                else
                {
                    MessageBox.Show(string.Format(Properties.Resources.ErrorWithMessage, result.ErrorReason));
                }
            }
        }

        public void Delete()
        {
            MessageBoxResult answer = MessageBox.Show(Properties.Resources.DeleteSpecialCards, string.Empty, MessageBoxButton.YesNo, MessageBoxImage.Warning);

            if ( answer == MessageBoxResult.Yes)
            {
                SpecialCard specialcard = new SpecialCard();
                // Deletion sends a null master card and empty strings for the other two cards.
                specialcard.Master_card = null;
                specialcard.Online_card = string.Empty;
                specialcard.Battery_card = string.Empty;

                GarmeBexHelper.SetSpecialCard(specialcard, GetResultSetSpecialCard);
            }
        }

        void RefreshSpecialCard(Result result)
        {
            if (result.Success)
                GarmeBexHelper.GetSpecialCard(DisplaySpecialCard);

        }

        void TagRefusedEvent(object sender, TagRefusedEventArgs e)
        {
            // Since at most one flag can be on, at most one field receives the tag id, and it goes
            // through its setter so it notifies. If no flag is on, the event only clears and
            // refreshes.
            if (_autoDetectOnlineCardIsChecked)
                Online_card = e.TagId;

            if (_autoDetectBatteryCardIsChecked)
                Battery_card = e.TagId;

            if (_autoDetectMasterCardIsChecked)
                Master_card = e.TagId;

            // Auto-detect captures a single tag; every toggle is switched off after it.
            DisableAutoDetect();

            // Refreshes all bindings so the toggles and their colours show off again.
            NotifyOfPropertyChange(string.Empty);
        }

        void DisableAutoDetect()
        {
            _autoDetectOnlineCardIsChecked = false;
            _autoDetectBatteryCardIsChecked = false;
            _autoDetectMasterCardIsChecked = false;
        }
        #endregion
    }
}
