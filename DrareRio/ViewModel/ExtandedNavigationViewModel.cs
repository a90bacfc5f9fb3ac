/*
 * Backs the navigation pane: every read-only property reads the SoltedorBridgeModel singleton or
 * the executing assembly each time it is read, and the setter-backed properties hold a
 * string-keyed screen dictionary, the selected screen and the menu delegates that the host
 * assigns. The model's OnGeneralInfosUpdated event drives the class. The handler moves the update
 * state forward, starts or stops a 20 ms timer that spins CylinderAngle, and then refreshes every
 * binding at once. LogoutButton and ChangeLanguage only forward to the host-supplied Logout and
 * Language delegates, so those must be set before the view calls them.
 */
using Caliburn.Micro;
using Action = System.Action;
using DrareRio.Entities;
using DrareRio.Interfaces;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Resources;
using System;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// Navigation pane. It shows bridge identity, user, time and language, and tracks a firmware
    /// update through UpdateStep while the host injects the menu actions.
    /// </summary>
    public class ExtandedNavigationViewModel : Screen, INavigationViewModel
    {
        /// <summary>
        /// The state only moves None to UpdateInProgress to UpdateDone. It never returns to None,
        /// so the update banner stays visible once shown.
        /// </summary>
        private enum UpdateStep
        {
            /// <summary>
            /// The initial state, before any upgrade has been seen; the banner is collapsed only
            /// here.
            /// </summary>
            None,
            /// <summary>
            /// Entered when the model first reports Upgrading while still None; the cylinder timer
            /// runs only in this state.
            /// </summary>
            UpdateInProgress,
            /// <summary>
            /// Entered when Upgrading turns false during InProgress; a later Upgrading true leaves
            /// this state unchanged.
            /// </summary>
            UpdateDone
        };

        /// <summary>
        /// An enum field defaults to its zero member, so a new instance starts in None with
        /// UpdateVisibility collapsed.
        /// </summary>
        private UpdateStep _updateState;
        /// <summary>
        /// A DispatcherTimer raises Tick on the dispatcher thread, so the CylinderAngle
        /// notifications from the tick reach bindings on that thread.
        /// </summary>
        private readonly DispatcherTimer _cylinderRotationTimer = new DispatcherTimer();
        /// <summary>
        /// Between ticks this holds multiples of 4 from 0 to 356; during the wrapping tick it is
        /// briefly set to 360, which also raises a notification, before it returns to 0.
        /// </summary>
        private int _cylinderAngle;

        /// <summary>
        /// Filled only through the private ItemList setter, so code outside this class can change
        /// the entries but cannot swap the dictionary.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, Caliburn.Micro.IScreen> _itemList;
        private Caliburn.Micro.IScreen _selectedItem;
        /// <summary>
        /// These delegate fields stay null until the host assigns the matching property.
        /// </summary>
        private Action _collapse;
        private Action _extend;
        private Action _logout;
        private Action _shutdown;
        private Action _restore;
        private Action _backup;
        private Action _selectDoorFile;
        private Action _reboot;
        private Action _configureRFNM;
        private Action _language;
        private Action _systemInfo;
        private Action _configLog;
        private Action _getLog;
        private Action _openAPILogs;

        public ExtandedNavigationViewModel()
        {
            // Bridge info changes reach this pane only through this event, which drives both the
            // update state and the full binding refresh.
            SoltedorBridgeModel.Instance.OnGeneralInfosUpdated += Model_OnGeneralInfosUpdated;

            // Assigning through the property rather than the field raises the ItemList and
            // ItemListView notifications together.
            ItemList = new System.Collections.Generic.Dictionary<string, Caliburn.Micro.IScreen>();
            // At 4 degrees every 20 ms the cylinder turns 200 degrees per second, one full turn in
            // 90 ticks (1.8 s).
            _cylinderRotationTimer.Interval = TimeSpan.FromMilliseconds(20);
            // The timer is only wired here and is not started; Model_OnGeneralInfosUpdated starts
            // and stops it.
            _cylinderRotationTimer.Tick += CylinderRotationTimer_Tick;
        }

        // ***********************************************************************************
        // property
        // ***********************************************************************************

        public string UpdateMessage => _updateState != UpdateStep.UpdateInProgress ? Properties.Resources.UpdateDone : Properties.Resources.UpdateInProgress;

        /// <summary>
        /// Both UpdateMessage and UpdateLogo treat None like UpdateDone and show the done text and
        /// check mark, which is harmless because UpdateVisibility hides the banner in None.
        /// </summary>
        public DrawingBrush UpdateLogo => _updateState != UpdateStep.UpdateInProgress ? Icons.GreenCheckMark : Icons.CylinderLogo;

        /// <summary>
        /// Written only by the rotation tick and by the reset when an update finishes; the equality
        /// check skips notification when the reset finds the angle already at 0.
        /// </summary>
        public int CylinderAngle
        {
            get
            {
                return _cylinderAngle;
            }

            set
            {
                if (_cylinderAngle == value)
                {
                    return;
                }

                _cylinderAngle = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(CylinderAngle)));
            }
        }

        /// <summary>
        /// Visible in both InProgress and Done, so the banner stays up after the update and only
        /// its message and logo change.
        /// </summary>
        public Visibility UpdateVisibility => _updateState != UpdateStep.None ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// Version of the executing assembly, so it reflects the build that contains this class.
        /// </summary>
        public string SoftwareVersion => $"v {Assembly.GetExecutingAssembly().GetName().Version}";

        /// <summary>
        /// Interpolating a missing value gives an empty string, so a bridge without an id shows
        /// only the "id " prefix.
        /// </summary>
        public string SoltedorBridgeId => $"id {SoltedorBridgeModel.Instance.Id}";

        public string SoltedorBridgeVersion => $"v{SoltedorBridgeModel.Instance.Version}";

        /// <summary>
        /// Empty when the bridge reports no serial, so the label shows nothing rather than a bare
        /// prefix.
        /// </summary>
        public string SerialNumber => !string.IsNullOrEmpty(SoltedorBridgeModel.Instance.SerialNumber) ? $"Serial number {SoltedorBridgeModel.Instance.SerialNumber}" : "";

        /// <summary>
        /// These properties read the model live with no caching, so the view sees new values only
        /// when a notification is raised, as the update handler does for all bindings.
        /// </summary>
        public string UserName => SoltedorBridgeModel.Instance.UserName;

        public string SoltedorBridgeIp => SoltedorBridgeModel.Instance.Host;

        public DateTime Date => SoltedorBridgeModel.Instance.Time;

        public System.Collections.Generic.Dictionary<string, Caliburn.Micro.IScreen> ItemList
        {
            get
            {
                return _itemList;
            }

            // The setter is private and the constructor is its only caller in this class.
            private set
            {
                // Dictionaries compare by reference here, so assigning a new instance always
                // notifies even with the same contents.
                if (object.Equals(ItemList, value))
                {
                    return;
                }

                _itemList = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ItemListView)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ItemList)));
            }
        }

        public ICollectionView ItemListView
        {
            get
            {
                // Returning null gives a binding no view rather than a view over nothing.
                if (ItemList == null)
                {
                    return null;
                }

                // The view is over the dictionary, so its items are KeyValuePair entries and
                // bindings read Key and Value.
                return CollectionViewSource.GetDefaultView(ItemList);
            }
        }

        /// <summary>
        /// Notifies only when object.Equals reports a different screen, so assigning the same
        /// instance again is silent.
        /// </summary>
        public Caliburn.Micro.IScreen SelectedItem
        {
            get
            {
                return _selectedItem;
            }

            set
            {
                if (object.Equals(_selectedItem, value))
                {
                    return;
                }

                _selectedItem = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedItem)));
            }
        }

        /// <summary>
        /// Flag has no notification of its own; after a language change it is re-read only when
        /// some caller raises a change for all properties.
        /// </summary>
        public DrawingBrush Flag
        {
            get
            {
                // Chosen by exact culture name, and any culture not listed falls back to the UK
                // flag.
                switch (Properties.Resources.Culture.Name)
                {
                    // The explicit en-US case returns the same flag as the default branch.
                    case "en-US":
                        return Icons.FlagUK;

                    case "fr-FR":
                        return Icons.FlagFR;

                    case "de-DE":
                        return Icons.FlagDE;

                    case "nl-NL":
                        return Icons.FlagNL;

                    default:
                        return Icons.FlagUK;
                }
            }
        }

        /// <summary>
        /// Host-supplied callbacks. Each setter notifies only when a different delegate is
        /// assigned.
        /// </summary>
        public Action Collapse
        {
            get
            {
                return _collapse;
            }

            set
            {
                if (object.Equals(_collapse, value))
                {
                    return;
                }

                _collapse = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Collapse)));
            }
        }

        public Action Extend
        {
            get
            {
                return _extend;
            }

            set
            {
                if (object.Equals(_extend, value))
                {
                    return;
                }

                _extend = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Extend)));
            }
        }

        /// <summary>
        /// Invoked by LogoutButton; Language is invoked the same way by ChangeLanguage, and the
        /// other delegates here are only stored and exposed to the view.
        /// </summary>
        public Action Logout
        {
            get
            {
                return _logout;
            }

            set
            {
                if (object.Equals(_logout, value))
                {
                    return;
                }

                _logout = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Logout)));
            }
        }

        public Action Shutdown
        {
            get
            {
                return _shutdown;
            }

            set
            {
                if (object.Equals(_shutdown, value))
                {
                    return;
                }

                _shutdown = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Shutdown)));
            }
        }

        public Action Restore
        {
            get
            {
                return _restore;
            }

            set
            {
                if (object.Equals(_restore, value))
                {
                    return;
                }

                _restore = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Restore)));
            }
        }

        public Action Backup
        {
            get
            {
                return _backup;
            }

            set
            {
                if (object.Equals(_backup, value))
                {
                    return;
                }

                _backup = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Backup)));
            }
        }

        public Action SelectDoorFile
        {
            get
            {
                return _selectDoorFile;
            }

            set
            {
                if (object.Equals(_selectDoorFile, value))
                {
                    return;
                }

                _selectDoorFile = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectDoorFile)));
            }
        }

        public Action Reboot
        {
            get
            {
                return _reboot;
            }

            set
            {
                if (object.Equals(_reboot, value))
                {
                    return;
                }

                _reboot = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Reboot)));
            }
        }

        public Action ConfigureRFNM
        {
            get
            {
                return _configureRFNM;
            }

            set
            {
                if (object.Equals(_configureRFNM, value))
                {
                    return;
                }

                _configureRFNM = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConfigureRFNM)));
            }
        }

        public Action Language
        {
            get
            {
                return _language;
            }

            set
            {
                if (object.Equals(_language, value))
                {
                    return;
                }

                _language = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Language)));
            }
        }

        public Action SystemInfo
        {
            get
            {
                return _systemInfo;
            }

            set
            {
                if (object.Equals(_systemInfo, value))
                {
                    return;
                }

                _systemInfo = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SystemInfo)));
            }
        }

        public Action GetLog
        {
            get
            {
                return _getLog;
            }

            set
            {
                if (object.Equals(_getLog, value))
                {
                    return;
                }

                _getLog = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(GetLog)));
            }
        }

        public Action ConfigLog
        {
            get
            {
                return _configLog;
            }

            set
            {
                if (object.Equals(_configLog, value))
                {
                    return;
                }

                _configLog = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConfigLog)));
            }
        }
        public Action OpenAPILogs
        {
            get
            {
                return _openAPILogs;
            }

            set
            {
                if (object.Equals(_openAPILogs, value))
                {
                    return;
                }

                _openAPILogs = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(OpenAPILogs)));
            }
        }

        /// <summary>
        /// Forwards straight to the host delegate and does no work of its own.
        /// </summary>
        public void LogoutButton()
        {
            // Logout must be assigned before the button is used, or invoking it throws
            // NullReferenceException. The same applies to Language below.
            Logout();
        }

        /// <summary>
        /// Runs the host's language action; the pane's text and Flag stay as they were until a
        /// later refresh of all properties.
        /// </summary>
        public void ChangeLanguage()
        {
            Language();
        }

        private void CylinderRotationTimer_Tick(object sender, EventArgs e)
        {
            // Wraps to 0 at 360, for example 356 + 4 gives 360, which becomes 0.
            CylinderAngle += 4;
            // Using >= rather than == also wraps any value past 360, not only exactly 360.
            if (CylinderAngle >= 360)
            {
                CylinderAngle = 0;
            }
        }

        private void Model_OnGeneralInfosUpdated(object sender, EventArgs e)
        {
            // If we detect an upgrade, shows an upgrage status 
            if (_updateState == UpdateStep.None && SoltedorBridgeModel.Instance.Upgrading)
            {
                // The timer starts in the same call that sets InProgress, and its first tick comes
                // about 20 ms later.
                _cylinderRotationTimer.Start();
                _updateState = UpdateStep.UpdateInProgress;
            }
            else
                if (_updateState == UpdateStep.UpdateInProgress && SoltedorBridgeModel.Instance.Upgrading == false)
            {
                // Stopping the timer before the reset keeps a pending tick from moving the angle
                // off 0 again.
                _cylinderRotationTimer.Stop();
                // Resets the cylinder to its upright position, since the next tick will not
                // arrive.
                CylinderAngle = 0;
                // Trace: Upgrading reported false, true, true, false gives None, InProgress,
                // InProgress, Done; if Upgrading is reported true again afterwards, neither branch
                // matches, so the spinner does not restart.
                _updateState = UpdateStep.UpdateDone;
            }

            // Message, logo, visibility and bridge fields all derive from model state, so every
            // binding is refreshed.
            NotifyOfPropertyChange(string.Empty);
        }
    }
}
