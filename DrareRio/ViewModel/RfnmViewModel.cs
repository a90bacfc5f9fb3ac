/*
 * Backs a device window for an RF network manager by exposing one DeviceEntity, taken from a
 * DeviceViewModel, as bindable properties for the window's panels: name, status, network settings,
 * manager replacement and input configuration. Edits to the DHCP flag, IP address, mask and
 * gateway are stored in a DeviceNetwork object, which Submit sends through GarmeBexHelper. Results
 * come back through callbacks such as DisplayResult. The constructor fills the option lists and
 * the end-device checklists, then starts a thread that requests the input configuration; its
 * callback ticks the matching checklist items. UpdateDevice reloads the entity and raises a change
 * notification for every property at once. ModifyName, ApplyName and CancelName switch the name
 * field and its buttons between read-only and editable states.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Caliburn.Micro;
using GarmeBex;
using GarmeBex.Entities;
using Device = GarmeBex.Entities.Device;
using DrareRio.Entities;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Resources;
using DrareRio.Properties;
using DrareRio.ViewModel.Popups;
using Logger = Seal.Logging.Logger;

namespace DrareRio.ViewModel
{
    public class RfnmViewModel : Screen
    {
        #region Variables
        /// <summary>
        /// Source view model for this window; it supplies the entity, the Id, the name used to undo
        /// edits and the linked devices behind the checklists.
        /// </summary>
        private DeviceViewModel _device;
        /// <summary>
        /// Entity read by nearly every property; UpdateDevice refreshes it in place.
        /// </summary>
        private DeviceEntity _deviceData;
        /// <summary>
        /// Network settings the user wants to apply, seeded from the entity's details; Submit sends
        /// this whole object.
        /// </summary>
        private DeviceNetwork _deviceNetwork;
        /// <summary>
        /// Stays null until GetInputConfiguration receives a non-null configuration; SubmitIO does
        /// nothing while it is null.
        /// </summary>
        private InputConfig _inputConfig;

        private string _name;
        /// <summary>
        /// Manager to be replaced; Clear sets it to this window's own device.
        /// </summary>
        private DeviceEntity _selectedOldRfnm;
        /// <summary>
        /// Optional substitute manager; Clear resets it to null.
        /// </summary>
        private DeviceEntity _selectedNewRfnm;

        /// <summary>
        /// RfnmVisibility and ReplaceVisibility are always set as a pair by Clear and Replace, so
        /// only one of the two panels shows.
        /// </summary>
        private Visibility _rfnmVisibility;
        private Visibility _replaceVisibility;

        /// <summary>
        /// Together with the three visibilities and two colour strings below, this holds the state
        /// of the name editor, which ModifyName, ApplyName and CancelName switch as a group.
        /// </summary>
        private bool _isReadonly;
        private Visibility _modifyNameVisibility;
        private Visibility _applyNameVisibility;
        private Visibility _cancelNameVisibility;
        private String _nameForeground;
        private string _nameBackground;

        private ObservableCollection<string> _functionsMainInput;
        private ObservableCollection<string> _functionsMainOutput;
        private ObservableCollection<string> _modes;
        private ObservableCollection<string> _dependOnInput;

        /// <summary>
        /// Set to true while a network submit is pending; DisplayResult sets it back to false.
        /// </summary>
        private bool _isLoading1;
        #endregion

        public RfnmViewModel(DeviceViewModel device)
        {
            _device = device;
            // Cached so that every property reads the same entity instance that UpdateDevice later
            // refreshes.
            _deviceData = _device.DeviceData;

            _deviceNetwork = new DeviceNetwork();
            // The Id tells the network call which device the wanted settings belong to.
            _deviceNetwork.Id = _device.Id;

            // The window opens with the name read-only, matching the state that ApplyName and
            // CancelName restore.
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Collapsed;
            CancelNameVisibility = Visibility.Collapsed;

            ReplaceVisibility = Visibility.Hidden;

            NameForeground = "LightGray";
            NameBackground = "Transparent";

            Name = _device.Name;

            // A missing DisableDhcp value is treated as DHCP enabled, so the DHCP option starts
            // checked.
            if (_deviceData.Details.DisableDhcp.HasValue)
                _deviceNetwork.WantedDisableDHCP = _deviceData.Details.DisableDhcp.Value;
            else
                _deviceNetwork.WantedDisableDHCP = false;

            _deviceNetwork.WantedNetworkIp = _deviceData.Details.NetworkAddress;
            _deviceNetwork.WantedNetworkSubmask = _deviceData.Details.NetworkMask;
            _deviceNetwork.WantedNetworkGateway = _deviceData.Details.NetworkGateway;

            // Must run after _deviceData is assigned, because it selects this device as the
            // manager to replace and shows the main panel.
            Clear();

            DisplayName = string.Format("SOLTEDOR'Ploy - Rfnm {0}", _device.Id);

            // The option lists are built once here and never change; their private setters are
            // only used in this constructor.
            FunctionsMainInput = new ObservableCollection<string>();
            FunctionsMainInput.Add("no-function");
            FunctionsMainInput.Add("signal-door-contact");
            FunctionsMainInput.Add("signal-door-contact-and-ack-alarms");
            FunctionsMainInput.Add("open-door");
            FunctionsMainInput.Add("open-permanently");
            FunctionsMainInput.Add("close-permanently");
            FunctionsMainInput.Add("ack-alarms");
            FunctionsMainInput.Add("watch-tamper");
            FunctionsMainInput.Add("watch-door-left-opened");
            FunctionsMainInput.Add("watch-door-left-opened-and-signal-door-contact");
            FunctionsMainInput.Add("watch-door-left-opened-till-closed");
            FunctionsMainInput.Add("watch-door-left-opened-till-closed-and-signal-door-contact");
            FunctionsMainInput.Add("healthcare-function");
            FunctionsMainInput.Add("used-by-PLC");

            FunctionsMainOutput = new ObservableCollection<string>();
            FunctionsMainOutput.Add("no-function");
            FunctionsMainOutput.Add("device-alarm");
            FunctionsMainOutput.Add("input-1-alarm");
            FunctionsMainOutput.Add("input-1-device-alarm");
            FunctionsMainOutput.Add("input-2-alarm");
            FunctionsMainOutput.Add("input-2-device-alarm");
            FunctionsMainOutput.Add("alarm");
            FunctionsMainOutput.Add("input-1-2-alarm");
            FunctionsMainOutput.Add("input-1-2-device-alarm");
            FunctionsMainOutput.Add("input-1-feedback");
            FunctionsMainOutput.Add("input-2-feedback");
            FunctionsMainOutput.Add("device-lost-alarm");
            FunctionsMainOutput.Add("normal");

            Modes = new ObservableCollection<string>();
            Modes.Add("normally-opened");
            Modes.Add("normally-closed");
            Modes.Add("normally-opened-edge-triggering");
            Modes.Add("normally-closed-edge-triggering");

            DependOnInput = new ObservableCollection<string>();
            DependOnInput.Add("none");
            DependOnInput.Add("set");
            DependOnInput.Add("unset");

            // Both checklists get one Item per linked device key, in the same order, so each input
            // can tick the same devices independently.
            MainInput1EndDevices = new ObservableCollection<Item>();
            MainInput2EndDevices = new ObservableCollection<Item>();
            foreach (var device2 in _device.LinkedDevices)
            {
                MainInput1EndDevices.Add(new Item(device2.Key));
                MainInput2EndDevices.Add(new Item(device2.Key));
            }

            // The input configuration request runs on a separate thread so the constructor does
            // not wait for it; the result arrives through GetInputConfiguration.
            System.Threading.Thread thread = new System.Threading.Thread(OnWindowLoaded);
            thread.Start();

            IsLoading1 = false;
        }

        #region Binds
        public ObservableCollection<Item> MainInput1EndDevices { get; }
        public ObservableCollection<Item> MainInput2EndDevices { get; }

        /// <summary>
        /// Null until the device's input configuration has been received.
        /// </summary>
        public InputConfig IOConfig
        {
            get { return _inputConfig; }
        }

        public string Id
        {
            get { return _deviceData.Id; }
        }

        public string Name
        {
            get { return _name; }
            set
            {
                // An ordinal comparison skips the change event when the text is identical, for
                // example when CancelName restores an unchanged name.
                if (string.Equals(_name, value, StringComparison.Ordinal))
                    return;

                _name = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Name)));
            }
        }

        public string Version
        {
            get
            {
                // Shows "Unknown" when the entity, its details or its firmware data is null;
                // otherwise the firmware version string, e.g. "v: 1.2".
                return string.Format("v: {0}", _deviceData == null || _deviceData.Details == null ||
                                               _deviceData.Details.FirmwareData == null
                    ? "Unknown"
                    : _deviceData.Data.Details.FirmwareData.FirmwareVersion);
            }
        }

        public SolidColorBrush StatusColor
        {
            get
            {
                // All four transitional states (coupling, decoupling, out-of-sync, syncing) share
                // orange; any status not listed falls back to the primary colour.
                switch (_deviceData.Status)
                {
                    case "new":
                        return MyColors.Blue_223e4c;
                    case "synced":
                        return MyColors.Green_007E2E;
                    case "coupling":
                        return MyColors.Orange_FF6900;
                    case "decoupling":
                        return MyColors.Orange_FF6900;
                    case "out-of-sync":
                        return MyColors.Orange_FF6900;
                    case "syncing":
                        return MyColors.Orange_FF6900;
                    case "missing":
                        return MyColors.Third;
                    default:
                        return MyColors.Primary;
                }
            }
        }

        public string StatusName
        {
            get
            {
                // Maps each known status string to a localized label; an unknown status gives an
                // empty string rather than the raw value.
                switch (_deviceData.Status)
                {
                    case "new":
                        return Properties.Resources.New;
                    case "synced":
                        return Properties.Resources.Synced;
                    case "coupling":
                        return Properties.Resources.Coupling;
                    case "decoupling":
                        return Properties.Resources.Decoupling;
                    case "out-of-sync":
                        return Properties.Resources.OutOfSync;
                    case "syncing":
                        return Properties.Resources.Syncing;
                    case "missing":
                        return Properties.Resources.Missing;
                    default:
                        return string.Empty;
                }
            }
        }

        public String LastActivity
        {
            get
            {
                // Argument {1} is the label and {0} the date, so the label is printed first,
                // followed by the local time in general short format; DateTime.MinValue is shown
                // when the device has no state.
                return string.Format("{1} : {0:g}",
                    _deviceData.State != null ? _deviceData.State.LastActivity.ToLocalTime() : DateTime.MinValue,
                    Properties.Resources.LastActivity);
            }
        }

        public bool CanWakeUp
        {
            get
            {
                // An offline device can never be woken. Online RFNM and ACM devices can always be
                // woken, even while coupling; other types cannot be woken while coupling.
                if (!_deviceData.IsOnline)
                    return false;

                if (_deviceData.Type == DeviceEntity.Devicetype.RFNM ||
                    _deviceData.Type == DeviceEntity.Devicetype.ACM)
                    return true;

                return _deviceData.Status != "coupling";
            }
        }

        public bool CanTest
        {
            get
            {
                // Testing is allowed only for devices that have been synced at least once; new,
                // coupling and decoupling devices are excluded.
                return _deviceData.Status == "synced" ||
                       _deviceData.Status == "out-of-sync" ||
                       _deviceData.Status == "syncing" ||
                       _deviceData.Status == "missing";
            }
        }

        public bool CanRestart
        {
            get
            {
                // Restart is refused for devices not yet coupled or still coupling; every other
                // status, including unknown ones, allows it.
                return _deviceData.Status != "new" &&
                       _deviceData.Status != "coupling";
            }
        }


        /// Static
        public Visibility StaticVisibility
        {
            // The static-address fields are shown only when DHCP is disabled, so this value
            // follows the same flag as Static_Check.
            get
            {
                if (!_deviceNetwork.WantedDisableDHCP)
                    return Visibility.Collapsed;

                return Visibility.Visible;
            }
        }

        public bool Static_Check
        {
            get { return _deviceNetwork.WantedDisableDHCP; }
            set
            {
                // Static_Check and DHCPClient_Check are two views of the single WantedDisableDHCP
                // flag, so they act as a radio pair; StaticVisibility is notified because it
                // derives from the same flag.
                if (Static_Check == value)
                    return;

                _deviceNetwork.WantedDisableDHCP = value;
                NotifyOfPropertyChange("StaticVisibility");
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Static_Check)));
            }
        }

        public bool DHCPClient_Check
        {
            get { return !_deviceNetwork.WantedDisableDHCP; }
            set
            {
                // Stores the inverse, so checking this option clears WantedDisableDHCP; unlike
                // Static_Check it raises its events even when the value is unchanged.
                _deviceNetwork.WantedDisableDHCP = !value;
                NotifyOfPropertyChange("StaticVisibility");
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DHCPClient_Check)));
            }
        }

        public string DeviceIp
        {
            get { return _deviceNetwork.WantedNetworkIp; }
            set
            {
                // IP, mask and gateway write straight into the pending DeviceNetwork object;
                // nothing reaches the device until Submit.
                if (string.Equals(DeviceIp, value, StringComparison.Ordinal))
                    return;

                _deviceNetwork.WantedNetworkIp = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DeviceIp)));
            }
        }

        public string Netmask
        {
            get { return _deviceNetwork.WantedNetworkSubmask; }
            set
            {
                if (string.Equals(Netmask, value, StringComparison.Ordinal))
                    return;

                _deviceNetwork.WantedNetworkSubmask = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Netmask)));
            }
        }

        public string Gateway
        {
            get { return _deviceNetwork.WantedNetworkGateway; }
            set
            {
                if (string.Equals(Gateway, value, StringComparison.Ordinal))
                    return;

                _deviceNetwork.WantedNetworkGateway = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Gateway)));
            }
        }

        public ICollectionView LinkedDevices
        {
            // Returns the default collection view over the source's linked devices, so the window
            // shares that view rather than creating a copy.
            get { return CollectionViewSource.GetDefaultView(_device.LinkedDevices); }
        }

        public Visibility LinkedDeviceVisibility
        {
            get
            {
                // A null or empty list of linked devices hides the whole section.
                if (_device.LinkedDevices == null || _device.LinkedDevices.Count == 0)
                    return Visibility.Collapsed;

                return Visibility.Visible;
            }
        }

        public ICollectionView OldRfnms
        {
            get
            {
                // Devices whose product is "RFNetManager" choose from RfnmList; any other product
                // uses RfnmV2List. Managers that are new, coupling or decoupling are filtered out,
                // and null is returned while the list has not been loaded.
                if (_deviceData.Data.Product == "RFNetManager")
                {
                    if (DevicesModel.Instance.RfnmList == null)
                        return null;

                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmList.Where(x =>
                        x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling"));
                }
                else
                {
                    if (DevicesModel.Instance.RfnmV2List == null)
                        return null;

                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmV2List.Where(x =>
                        x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling"));
                }
            }
        }

        public DeviceEntity SelectedOldRfnm
        {
            get { return _selectedOldRfnm; }
            set
            {
                // The static Equals also handles null on either side; OldRfnmLinkedDevices is
                // notified because its contents depend on this selection.
                if (Equals(_selectedOldRfnm, value))
                    return;

                _selectedOldRfnm = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(OldRfnmLinkedDevices)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedOldRfnm)));
            }
        }

        public ICollectionView OldRfnmLinkedDevices
        {
            get
            {
                // Returns null when nothing is selected or the devices are not loaded; otherwise
                // it lists the devices whose ParentId equals the selected manager's Id.
                if (DevicesModel.Instance.Devices == null || SelectedOldRfnm == null)
                    return null;

                return CollectionViewSource.GetDefaultView(DevicesModel.Instance.Devices.Where(x => x.ParentId == SelectedOldRfnm.Id));
            }
        }

        public ICollectionView NewRfnms
        {
            get
            {
                // Built with the same product and status rules as OldRfnms, so both selectors
                // offer the same candidates.
                if (_deviceData.Data.Product == "RFNetManager")
                {
                    if (DevicesModel.Instance.RfnmList == null)
                        return null;

                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmList.Where(x =>
                        x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling"));
                }
                else
                {
                    if (DevicesModel.Instance.RfnmV2List == null)
                        return null;

                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmV2List.Where(x =>
                        x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling"));
                }
            }
        }

        public DeviceEntity SelectedNewRfnm
        {
            get { return _selectedNewRfnm; }
            set
            {
                // Like SelectedOldRfnm, changing this value also notifies the dependent
                // linked-device list.
                if (Equals(_selectedNewRfnm, value))
                    return;

                _selectedNewRfnm = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NewRfnmLinkedDevices)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedNewRfnm)));
            }
        }

        public ICollectionView NewRfnmLinkedDevices
        {
            get
            {
                // Returns null when nothing is selected or the devices are not loaded; otherwise
                // it lists the devices whose ParentId equals the selected substitute's Id.
                if (DevicesModel.Instance.Devices == null || SelectedNewRfnm == null)
                    return null;

                return CollectionViewSource.GetDefaultView(DevicesModel.Instance.Devices.Where(x => x.ParentId == SelectedNewRfnm.Id));
            }
        }

        public Visibility RfnmVisibility
        {
            get { return _rfnmVisibility; }
            set
            {
                if (_rfnmVisibility == value)
                    return;

                _rfnmVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(RfnmVisibility)));
            }
        }

        public Visibility ReplaceVisibility
        {
            get { return _replaceVisibility; }
            set
            {
                if (_replaceVisibility == value)
                    return;

                _replaceVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ReplaceVisibility)));
            }
        }

        public bool IsReadonly
        {
            get { return _isReadonly; }
            set
            {
                if (_isReadonly == value)
                    return;

                _isReadonly = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsReadonly)));
            }
        }

        public Visibility ModifyNameVisibility
        {
            get { return _modifyNameVisibility; }
            set
            {
                if (_modifyNameVisibility == value)
                    return;

                _modifyNameVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyNameVisibility)));
            }
        }

        public Visibility ApplyNameVisibility
        {
            get { return _applyNameVisibility; }
            set
            {
                if (_applyNameVisibility == value)
                    return;

                _applyNameVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ApplyNameVisibility)));
            }
        }

        public Visibility CancelNameVisibility
        {
            get { return _cancelNameVisibility; }
            set
            {
                if (_cancelNameVisibility == value)
                    return;

                _cancelNameVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(CancelNameVisibility)));
            }
        }

        public string NameForeground
        {
            get { return _nameForeground; }
            set
            {
                if (string.Equals(_nameForeground, value, StringComparison.Ordinal))
                    return;

                _nameForeground = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NameForeground)));
            }
        }

        public string NameBackground
        {
            get { return _nameBackground; }
            set
            {
                if (string.Equals(_nameBackground, value, StringComparison.Ordinal))
                    return;

                _nameBackground = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NameBackground)));
            }
        }

        public ObservableCollection<string> FunctionsMainInput
        {
            get { return _functionsMainInput; }
            private set
            {
                // The four option-list setters are private and only set in the constructor; the
                // equality check skips notification when the same instance is assigned.
                if (Equals(FunctionsMainInput, value))
                    return;

                _functionsMainInput = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(FunctionsMainInput)));
            }
        }

        public ObservableCollection<string> FunctionsMainOutput
        {
            get { return _functionsMainOutput; }
            private set
            {
                if (Equals(FunctionsMainOutput, value))
                    return;

                _functionsMainOutput = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(FunctionsMainOutput)));
            }
        }

        public ObservableCollection<string> Modes
        {
            get { return _modes; }
            private set
            {
                if (Equals(Modes, value))
                    return;

                _modes = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Modes)));
            }
        }

        public ObservableCollection<string> DependOnInput
        {
            get { return _dependOnInput; }
            private set
            {
                if (Equals(DependOnInput, value))
                    return;

                _dependOnInput = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DependOnInput)));
            }
        }

        public bool IsLoading1
        {
            get { return _isLoading1; }
            set
            {
                if (_isLoading1 == value)
                    return;

                _isLoading1 = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading1)));
            }
        }
        #endregion

        #region Functions
        public void UpdateDevice(Device device)
        {
            // The entity is refreshed in place, then the network fields are copied again from its
            // details. This overwrites any unsubmitted edits to the DHCP, IP, mask and gateway
            // fields.
            _deviceData.RefreshDevice(device);
            _deviceNetwork.Id = _device.Id;
            if (_deviceData.Details.DisableDhcp.HasValue)
                _deviceNetwork.WantedDisableDHCP = _deviceData.Details.DisableDhcp.Value;
            else
                _deviceNetwork.WantedDisableDHCP = false;

            _deviceNetwork.WantedNetworkIp = _deviceData.Details.NetworkAddress;
            _deviceNetwork.WantedNetworkSubmask = _deviceData.Details.NetworkMask;
            _deviceNetwork.WantedNetworkGateway = _deviceData.Details.NetworkGateway;

            // An empty property name tells the bindings that every property changed, so status,
            // version, colours and the Can* flags are all read again.
            NotifyOfPropertyChange("");
        }

        public void RefreshDevice()
        {
            // Asks for fresh device data and passes UpdateDevice as the callback that applies it.
            GarmeBexHelper.RefreshDevice(_deviceData.Id, UpdateDevice);
        }

        public async void Test()
        {
            // Pings the address stored in the entity's details, not the edited DeviceIp, then
            // shows and logs the returned status.
            var result = await GarmeBexHelper.PingTest(_deviceData.Details.NetworkAddress);
            MessageBox.Show(Properties.Resources.PingTestOn + " " + _deviceData.Details.NetworkAddress + "\n" + result.Status);
            Logger.Info($"Device [{Id}]: Ping test on address [{_deviceData.Details.NetworkAddress}] with result: {result.Status}.");
        }

        public void WakeUp()
        {
            Logger.Info($"Device [{Id}]: wakeup order.");
            GarmeBexHelper.WakeupDevice(Id);
        }

        public void Restart()
        {
            Logger.Info($"Device [{Id}]: restart order.");
            GarmeBexHelper.RestartDevice(Id);
        }

        public void Forget()
        {
            // A device still in "new" status only needs a plain OK/Cancel confirmation and is
            // forgotten without force.
            if (_deviceData.Status == "new")
            {
                if (MessageBox.Show(string.Format(DrareRio.Properties.Resources.QuestionForget, Id), 
                        DrareRio.Properties.Resources.ForgetDevice, 
                        MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                {
                    Logger.Info($"Device [{Id}]: forget order.");
                    GarmeBexHelper.ForgetDevice(Id, RefreshAfterRemoveDevice, false);
                    // The window is closed right after the request is sent; the outcome is handled
                    // by RefreshAfterRemoveDevice.
                    TryCloseAsync();
                }
            }
            else
            {
                // Any other status requires the confirmation dialog, because the forget is then
                // sent with the force flag.
                var viewModel = new ConfirmationBoxViewModel();
                viewModel.MainTitle = DrareRio.Properties.Resources.TitleForgetDevice;
                viewModel.DisplayName = string.Format(DrareRio.Properties.Resources.ForgetForceDevice, Id);
                viewModel.SubTitle = DrareRio.Properties.Resources.Dangerous;
                viewModel.MainText = DrareRio.Properties.Resources.MsgForgetForce;

                viewModel.ConfirmationText = DrareRio.Properties.Resources.TitleForget;
                viewModel.ConfirmationMsg = DrareRio.Properties.Resources.ConfirmationForgetForce;

                var result = NavManager.Instance.ShowDialog(viewModel);

                // The dialog returns a nullable bool; only an explicit true goes ahead, while
                // false or null (dialog dismissed) cancels.
                if (result != null && result.Value)
                {
                    Logger.Info($"Device [{Id}]: forget FORCE order.");
                    GarmeBexHelper.ForgetDevice(Id, RefreshAfterRemoveDevice, true);
                    TryCloseAsync();
                }
            }
        }

        private void RefreshAfterRemoveDevice(Result result)
        {
            // On success the bridge model's update routine runs to refresh the data shown
            // elsewhere; on failure a message is shown.
            if (result.Success)
            {
                SoltedorBridgeModel.Instance.UpdateRoutine();
            }
            else
            {
                MessageBox.Show(DrareRio.Properties.Resources.ErrorDeviceNotDeleted);
            }
        }

        public void Replace()
        {
            // Hides the main panel and shows the replacement panel; Clear switches the two back.
            RfnmVisibility = Visibility.Hidden;
            ReplaceVisibility = Visibility.Visible;
        }

        public void Submit()
        {
            // The applied flag is reset before sending, and the loading indicator stays on until
            // DisplayResult runs.
            _deviceNetwork.WantedConfigApplied = false;
            IsLoading1 = true;

            GarmeBexHelper.SetDeviceNetworkConfiguration(_deviceNetwork, DisplayResult);
        }

        public void DisplayResult(Result result)
        {
            // Shared callback for Submit, ApplyName and SubmitIO, so it always clears IsLoading1,
            // even for calls that never set it.
            IsLoading1 = false;
            if (result.Success)
            {
                MessageBox.Show(Properties.Resources.Success);
            }
            else
            {
                MessageBox.Show(result.ErrorReason);
            }
        }

        public void SubmitReplace()
        {
            var details = new ReplaceRfnmDetails();
            // Without a manager to replace nothing is sent. The substitute is optional and, when
            // absent, SubstituteRfnm keeps its default value.
            if (SelectedOldRfnm == null)
                return;
            details.OldRfnm = SelectedOldRfnm.Id;
            if (SelectedNewRfnm != null)
                details.SubstituteRfnm = SelectedNewRfnm.Id;

            GarmeBexHelper.ReplaceRfnm(details, ReplaceRfnmResult);
        }

        public void Clear()
        {
            // Returns the window to its main panel and resets the selection to this device as the
            // old manager with no substitute; it is used at construction and after a successful
            // replacement.
            RfnmVisibility = Visibility.Visible;
            ReplaceVisibility = Visibility.Hidden;
            SelectedOldRfnm = _deviceData;
            SelectedNewRfnm = null;
        }

        public void Switch()
        {
            // Swaps the two selections through their setters, so both linked-device lists are
            // notified; swapping with no substitute leaves the old selection null.
            var temp = SelectedOldRfnm;
            SelectedOldRfnm = SelectedNewRfnm;
            SelectedNewRfnm = temp;
        }

        public void ReplaceRfnmResult(Result result)
        {
            // Only a successful replacement resets the panel through Clear; on failure the
            // selections stay as they were so the user can retry.
            if (result.Success)
            {
                MessageBox.Show(Properties.Resources.Success);
                Clear();
            }
            else
            {
                MessageBox.Show(string.Format(Properties.Resources.ErrorWithMessage, result.ErrorReason));
            }
        }

        public void ModifyName()
        {
            // Makes the name editable, shows Apply and Cancel in place of Modify, and switches to
            // the editing colours.
            IsReadonly = false;
            ModifyNameVisibility = Visibility.Collapsed;
            ApplyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Visible;
            NameForeground = "#FF2F2F2F";
            NameBackground = "LightGray";
        }

        public void ApplyName()
        {
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Collapsed;
            CancelNameVisibility = Visibility.Collapsed;

            // Sends the current Name as custom data; the editor returns to read-only at once,
            // without waiting for the reply in DisplayResult.
            var customData = new DeviceCustomData(Name);
            GarmeBexHelper.SetDeviceCustomData(_device.Id, customData, DisplayResult);

            NameForeground = "LightGray";
            NameBackground = "Transparent";
        }

        public void CancelName()
        {
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Collapsed;
            CancelNameVisibility = Visibility.Collapsed;
            // Undoes the edit by restoring the name from the source view model.
            Name = _device.Name;
            NameForeground = "LightGray";
            NameBackground = "Transparent";
        }

        public void SubmitIO()
        {
            // Does nothing until the input configuration has been loaded, since the checked
            // devices are written into that object.
            if (_inputConfig == null)
                return;
            // Each input's end-device list is rebuilt from scratch with the names of the ticked
            // items. For example, ticking A and C under input 1 sends exactly [A, C], whatever the
            // list held before.
            _inputConfig.MainInput1.enddevices.Clear();
            _inputConfig.MainInput2.enddevices.Clear();

            _inputConfig.MainInput1.enddevices.AddRange(MainInput1EndDevices.Where(x => x.IsChecked).Select(x => x.Name));
            _inputConfig.MainInput2.enddevices.AddRange(MainInput2EndDevices.Where(x => x.IsChecked).Select(x => x.Name));

            GarmeBexHelper.SetInputConfiguration(Id, _inputConfig, DisplayResult);
        }
        #endregion

        #region WindowsFunctions
        public void OnWindowLoaded()
        {
            // Runs on the thread started by the constructor and only sends the request; the reply
            // is handled by GetInputConfiguration.
            GarmeBexHelper.GetInputConfiguration(Id, GetInputConfiguration);
        }

        private void GetInputConfiguration(InputConfig config)
        {
            // A null configuration is ignored, which leaves _inputConfig null so SubmitIO stays
            // inactive.
            if (config != null)
            {
                _inputConfig = config;

                // Only items whose names appear in the configuration are ticked; the others keep
                // their current state. A full property notification follows so IOConfig and the
                // rest of the window refresh.
                MainInput1EndDevices.Where(x => _inputConfig.MainInput1.enddevices.Contains(x.Name)).Apply(x => x.IsChecked = true);
                MainInput2EndDevices.Where(x => _inputConfig.MainInput2.enddevices.Contains(x.Name)).Apply(x => x.IsChecked = true);
                NotifyOfPropertyChange("");
            }
        }
        #endregion
    }
}
