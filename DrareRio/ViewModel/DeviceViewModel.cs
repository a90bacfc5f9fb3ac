using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.Resources;
using Seal.Logging;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class DeviceViewModel : Caliburn.Micro.Screen
    {
        #region Properties
        /// <summary>
        /// Drives the signal-test animation on the UI dispatcher; the interval and Tick handler are
        /// set in the constructor, and the timer runs only between StartSignalTestAnimation and
        /// StopSignalTestAnimation.
        /// </summary>
        private readonly DispatcherTimer _cylinderRotationTimer = new DispatcherTimer();

        /// <summary>
        /// True while a test is in progress; makes TestIcon show the animated bar icon instead of
        /// the normal test icon.
        /// </summary>
        private bool _isTestLoading;
        /// <summary>
        /// Milliseconds the animation keeps running after a test response arrives, so the user sees
        /// it even when the reply is instant.
        /// </summary>
        private readonly int _signalLoadingTime = 2000;
        /// <summary>
        /// Current animation frame, kept in 0..4 by the Tick handler and mapped to a bar icon by
        /// SignalLoadingIcon.
        /// </summary>
        private int _signalTestAnimationIndex;
        private DeviceEntity _DeviceData;
        private bool _isExpanded;
        private bool _isSelected;

        #endregion Properties


        #region Constructors

        /// <summary>
        /// Rejects a null device because nearly every property dereferences DeviceData without a
        /// null check. Nodes start expanded, and each tick of the 150 ms timer advances one frame,
        /// so the five frames loop every 750 ms.
        /// </summary>
        public DeviceViewModel(DeviceEntity device)
        {
            if (device == null) throw new ArgumentNullException(nameof(device));
            this.DeviceData = device;
            IsExpanded = true;
            LinkedDevices = new Dictionary<string, DeviceViewModel>();
            _cylinderRotationTimer.Interval = TimeSpan.FromMilliseconds(150);
            _cylinderRotationTimer.Tick += SignalTestAnimation_Tick;
        }

        private void SignalTestAnimation_Tick(object sender, EventArgs e)
        {
            // Wraps 4 back to 0, so the frames go 0,1,2,3,4,0,... and SignalLoadingIcon never hits
            // its default branch.
            _signalTestAnimationIndex = (_signalTestAnimationIndex + 1) % 5;
            NotifyOfPropertyChange(() => TestIcon);
        }
        private void StartSignalTestAnimation()
        {
            // The flag is set before notifying so the first TestIcon read already returns the
            // loading icon, even before the first tick.
            _isTestLoading = true;
            NotifyOfPropertyChange(() => TestIcon);
            _cylinderRotationTimer.Start();
        }
        private void StopSignalTestAnimation()
        {
            // Clearing the flag and resetting the index means the next test starts again from the
            // empty-bars frame.
            _isTestLoading = false;
            NotifyOfPropertyChange(() => TestIcon);
            _cylinderRotationTimer.Stop();
            // reset test animation index
            _signalTestAnimationIndex = 0;
        }
        /// <summary>
        /// Notifying with an empty property name tells WPF bindings that every property changed.
        /// That matters because the DeviceData setter skips all notifications when the new entity
        /// equals the old one, so bindings still refresh when the same or an equal entity is passed
        /// in.
        /// </summary>
        public void RefreshDevice(DeviceEntity device)
        {
            this.DeviceData = device;
            NotifyOfPropertyChange("");
        }
        #endregion Constructors

        #region Xaml Getter
        /// <summary>
        /// Device associated to the viewModel.
        /// </summary>
        public DeviceEntity DeviceData
        {
            get => _DeviceData;
            set
            {
                // Equal entities leave the field unchanged and raise no notification;
                // RefreshDevice covers that case.
                if (object.Equals(_DeviceData, value)) return;
                _DeviceData = value;

                // Every property derived from the entity is re-announced here, so a new derived
                // property must be added to this list or its binding keeps a stale value.
                NotifyOfPropertyChange(() => Id);
                NotifyOfPropertyChange(() => Name);
                NotifyOfPropertyChange(() => ParentId);
                NotifyOfPropertyChange(() => ParentName);
                NotifyOfPropertyChange(() => State);
                NotifyOfPropertyChange(() => StateText);
                NotifyOfPropertyChange(() => StatusColor);
                NotifyOfPropertyChange(() => CanWakeUp);
                NotifyOfPropertyChange(() => CanCouple);
                NotifyOfPropertyChange(() => CanUncouple);
                NotifyOfPropertyChange(() => CanRestart);
                NotifyOfPropertyChange(() => CanForget);
                NotifyOfPropertyChange(() => AccessMode);
                NotifyOfPropertyChange(() => ToolTip);
                NotifyOfPropertyChange(() => LastActivity);
                NotifyOfPropertyChange(() => DataType);
                NotifyOfPropertyChange(() => Type);
                NotifyOfPropertyChange(() => BatteryLevel);
                NotifyOfPropertyChange(() => BatteryState); 
                NotifyOfPropertyChange(() => DeviceIcon);
                NotifyOfPropertyChange(() => BLEQualityIcon);
                NotifyOfPropertyChange(() => TestIcon);
                NotifyOfPropertyChange(() => BorderColor);
                NotifyOfPropertyChange(() => OverlayColor);
                NotifyOfPropertyChange(() => ToolTipBattery);
                NotifyOfPropertyChange(() => ToolTipBLEQuality);
                NotifyOfPropertyChange(() => CanOpen);
                NotifyOfPropertyChange(() => CanAddtagcmd);
                NotifyOfPropertyChange(() => CanSetting);
                NotifyOfPropertyChange(() => CanTestBLEQuality);
                NotifyOfPropertyChange(() => CanTestRadio);
                NotifyOfPropertyChange(() => CanTestPing);
                NotifyOfPropertyChange(() => DeviceData);
            }
        }
        #region Datas
        public string Id
        {
            get => DeviceData.Id;
        }
        /// <summary>
        /// Get the name of the device.
        /// </summary>
        public string Name
        {
            get => DeviceData.Name;
        }
        public string ParentId
        {
            get => DeviceData.ParentId;
        }
        public string ParentName
        {
            get => DeviceData.ParentName;
        }
        /// <summary>
        /// Get device state as a string.
        /// </summary>
        public string State
        {
            get
            {
                // A missing State object becomes an empty string, so the switches that compare
                // State never match and fall to their defaults.
                if (DeviceData.State == null) return string.Empty;
                return DeviceData.State.Status;
            }
        }
        /// <summary>
        /// Get device state as a string.
        /// </summary>
        public string StateText
        {
            get
            {
                string time;
                // LastActivity is DateTime.MinValue whenever State is null, so a device with no
                // state object always shows the missing text before the switch is reached.
                if (LastActivity == DateTime.MinValue) return Resources.Missing;
                switch (State)
                {
                    case "new":
                        return Resources.New;
                    case "synced":
                        return Resources.Synced;
                    case "coupling":
                        return Resources.Coupling;
                    case "decoupling":
                        return Resources.Decoupling;
                    case "out-of-sync":
                        return Resources.OutOfSync;
                    case "syncing":
                        return Resources.Syncing;
                    case "missing":
                        // Only the missing state adds a duration, built by GetTimeSpan from the
                        // last activity; unmatched states give an empty string.
                        time = GetTimeSpan();
                        return $"{Resources.MissingFor} {time}";
                }
                return string.Empty;
            }
        }

                
        public string AccessMode
        {
            get
            {
                if (DeviceData.State == null) return string.Empty;
                return DeviceData.State.AccessMode;
            }
        }
        public DateTime LastActivity
        {
            get
            {
                if (DeviceData.State == null) return DateTime.MinValue;
                return DeviceData.State.LastActivity;
            }
        }
        public DeviceEntity.Devicetype DataType
        {
            get => DeviceData.Type;
        }
        public string Type
        {
            // Null-conditional access lets a device with no Data or Product pass null on to
            // MapToOfficialNaming.
            get => DeviceEntity.MapToOfficialNaming(DeviceData?.Data?.Product);
        }
        public string BatteryLevel
        {
            get => DeviceData.Data.BatteryLevel;
        }
        public DrawingBrush BatteryState
        {
            get
            {
                // Devices not powered by battery get no icon; battery devices with an unrecognised
                // or null level get the high-battery icon through the default branch of
                // GetBatteryIconFromName.
                if (DeviceData.ProductPower != DeviceEntity.PowerType.BATTERY) { return null; }
                return GetBatteryIconFromName(DeviceData.Data.BatteryLevel);
            }
        }
        public DrawingBrush DeviceIcon
        {
            get
            {
                // The V2 variants share the icon of their first version, except PROV2, which has
                // its own cylinder icon; any other type returns null and no icon is drawn.
                switch (DeviceData.Type)
                {
                    case DeviceEntity.Devicetype.RFNM: return Icons.Rfnm;
                    case DeviceEntity.Devicetype.RFNMV2: return Icons.Rfnm;
                    case DeviceEntity.Devicetype.ACM: return Icons.Acm;
                    case DeviceEntity.Devicetype.ACMV2: return Icons.Acm;
                    case DeviceEntity.Devicetype.CYLINDER: return Icons.Cylinder;
                    case DeviceEntity.Devicetype.GUARDIAN: return Icons.Guardian;
                    case DeviceEntity.Devicetype.PROV2: return Icons.CylinderV2;
                    case DeviceEntity.Devicetype.GUARD: return Icons.Guard;
                    case DeviceEntity.Devicetype.LOQ: return Icons.Loq;
                }
                return null;
            }
        }

        public DrawingBrush BLEQualityIcon
        {
            get
            {
                // A null or unknown quality string falls through to the empty-bars icon rather
                // than null.
                switch (DeviceData.Data.Details.BLEQuality)
                {
                    case "high": return Icons.BLEHigh;
                    case "medium": return Icons.BLEMedium;
                    case "low": return Icons.BLELow;
                    case "disconnected": return Icons.BLEDisconnected;
                }
                return Icons.Signal0Bars;
            }
        }
        public DrawingBrush TestIcon
        {
            get
            {
                // Order sets priority: a running test wins, then BLE quality, then radio, then
                // ping. A device that meets none of the test conditions shows no test icon.
                if (_isTestLoading) return SignalLoadingIcon;
                if (CanTestBLEQuality) return BLEQualityIcon;
                if (CanTestRadio) return Icons.Signal4Bars;
                if (CanTestPing) return Icons.PingTest;
                return null;
            }
        }

        public DrawingBrush SignalLoadingIcon
        {
            get
            {
                switch (_signalTestAnimationIndex)
                {
                    case 0: return Icons.Signal0Bars;
                    case 1: return Icons.Signal1Bars;
                    case 2: return Icons.Signal2Bars;
                    case 3: return Icons.Signal3Bars;
                    case 4: return Icons.Signal4Bars;
                    default: return null;
                }
            }
        }
        public SolidColorBrush BorderColor
        {
            get
            {
                // RFNM devices get the blue border and every other device the Third colour.
                if (!DeviceData.Data.IsRfnm) return MyColors.Third;
                return MyColors.Blue_587381;
            }
        }

        public SolidColorBrush OverlayColor
        {
            get
            {
                // Checked in order: unknown entity red, new device light blue, a child whose
                // parent Id is not among DevicesModel.Instance.Devices red, a child with a found
                // parent grey, and anything else transparent. SingleOrDefault throws if more than
                // one device has the same Id.
                if (DeviceData is UnknownEntity) return MyColors.Red_dc7f6f;
                if (DeviceData.Status == "new") return MyColors.Blue_b1d2e3;
                if (!string.IsNullOrEmpty(DeviceData.Data.ParentId) && DevicesModel.Instance.Devices.SingleOrDefault(x => x.Id == DeviceData.ParentId) == null) return MyColors.Red_dc7f6f;
                if (!(string.IsNullOrEmpty(DeviceData.Data.ParentId))) return MyColors.Grey_E4E4E4;
                return Brushes.Transparent;
            }
        }

        public SolidColorBrush TextColor
        {
            get
            {
                // TextColor depends only on selection, which is why the IsSelected setter
                // announces it.
                if (IsSelected) return MyColors.Secondary;
                return MyColors.Primary;
            }
        }

        public SolidColorBrush StatusColor
        {
            get
            {
                
                // Unknown entities always get the same blue as new devices, whatever their state
                // string says.
                if (DeviceData is UnknownEntity) return MyColors.Blue_223e4c;
                switch (State)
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
                    // Transitional states such as coupling, decoupling, out-of-sync and syncing
                    // share orange; an empty or unmatched state gets the Primary colour.
                    case "missing":
                        return MyColors.Third;
                }
                return MyColors.Primary;
            }
        }

        public bool IsExpanded
        {
            get => _isExpanded;
            set
            {
                // Ignores assignments of the current value, so the tree receives no redundant
                // change notifications.
                if (_isExpanded == value) return;
                _isExpanded = value;
                NotifyOfPropertyChange(() => IsExpanded);
            }
        }

        /// <summary>
        /// Define if viewModel is selected in tree.
        /// </summary>
        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (_isSelected == value) return;
                _isSelected = value;
                NotifyOfPropertyChange(() => TextColor);
                NotifyOfPropertyChange(() => IsSelected);
            }
        }

        public string ToolTip
        {
            get
            {
                // The first matching branch wins: RFNM, then online ACM, then a child whose parent
                // is not found, then coupled devices, then the general case. Each branch formats
                // last activity with ToLocalTime and falls back to the Unknown or Undefined texts
                // for missing fields.
                if (DeviceData.Data.IsRfnm)
                {
                    return $@"{Resources.LastActivity}: {LastActivity.ToLocalTime():g}
ip: {DeviceData?.Data?.Details?.NetworkAddress ?? Resources.Unknown}
v: {DeviceData?.Data?.Details?.FirmwareData?.FirmwareVersion ?? Resources.Unknown}";
                }
                // An ACM that is not online skips this branch and gets one of the shorter tooltips
                // below.
                if (DeviceData.Data.IsAcm && DeviceData.IsOnline)
                {
                    return $@"{Resources.LastActivity}: {LastActivity.ToLocalTime():g}
{Resources.AccessMode}: {AccessMode }
ip: {DeviceData?.Data?.Details?.NetworkAddress ?? Resources.Unknown}
v: {DeviceData?.Data?.Details?.FirmwareData?.FirmwareVersion ?? Resources.Unknown}
OSS: {(!string.IsNullOrEmpty(DeviceData?.Data?.Configuration?.OSSConfig) ? DeviceData?.Data?.Configuration?.OSSConfig : Resources.Undefined)}";
                }

                // Ghost cylinder
                if (!string.IsNullOrEmpty(DeviceData.Data.ParentId) && DevicesModel.Instance.Devices.SingleOrDefault(x => x.Id == DeviceData.ParentId) == null)
                {
                    return $@"{Resources.LastActivity}: {LastActivity.ToLocalTime():g}
v: {DeviceData?.Data?.Details?.FirmwareData?.FirmwareVersion ?? Resources.Unknown}
{Resources.BodyNumber}: {(!string.IsNullOrEmpty(DeviceData?.Details?.ProductionData?.BodyNumber) ? DeviceData?.Details?.ProductionData?.BodyNumber : Resources.Undefined)}
ParentId: {DeviceData.ParentId}";
                }

                if (DeviceData.IsCoupled)
                {
                    return $@"{Resources.LastActivity}: {LastActivity.ToLocalTime():g}
{Resources.AccessMode}: {AccessMode}
v: {DeviceData?.Data?.Details?.FirmwareData?.FirmwareVersion ?? Resources.Unknown}
OSS: {(!string.IsNullOrEmpty(DeviceData?.Data?.Configuration?.OSSConfig) ? DeviceData?.Data?.Configuration?.OSSConfig: Resources.Undefined)} 
{Resources.BodyNumber}: {(!string.IsNullOrEmpty(DeviceData?.Details?.ProductionData?.BodyNumber) ? DeviceData?.Details?.ProductionData?.BodyNumber : Resources.Undefined)}";
                }

                return $@"{Resources.LastActivity}: {LastActivity.ToLocalTime():g}
{Resources.AccessMode}: {AccessMode}
v: {DeviceData?.Data?.Details?.FirmwareData?.FirmwareVersion ?? Resources.Unknown}
OSS: {(!string.IsNullOrEmpty(DeviceData?.Data?.Configuration?.OSSConfig) ? DeviceData?.Data?.Configuration?.OSSConfig : Resources.Undefined)}";
            }
        }

        public string ToolTipBattery
        {
            get
            {
                // Maps the same level strings as GetBatteryIconFromName, but an unknown level here
                // gives an empty tooltip rather than the high text.
                switch (DeviceData.Data.BatteryLevel)
                {
                    case "medium": return Resources.Medium;
                    case "low": return Resources.Low;
                    case "dead": return Resources.Dead;
                    case "high": return Resources.High;
                }
                return string.Empty;
            }
        }
        public string ToolTipTestPing => $"{Resources.PingTest}";

        public string ToolTipTestRadio => $"{Resources.RadioTest}";
        public string ToolTipBLEQuality
        {
            get
            {
                // Percentages are shown only for the three connected levels; disconnected shows
                // its label alone and anything else an empty string.
                switch (DeviceData.Data.Details.BLEQuality)
                {
                    case "high": return $"{Resources.High} - {DeviceData.Data.Details.BLEQualityPercentage}%";
                    case "medium": return $"{Resources.Medium} - {DeviceData.Data.Details.BLEQualityPercentage}%";
                    case "low": return $"{Resources.Low} - {DeviceData.Data.Details.BLEQualityPercentage}%";
                    case "disconnected": return $"{Resources.Disconnected}";
                }
                return string.Empty;
            }
        }
        #endregion Datas
        #region Child devices
        /// <summary>
        /// Child nodes keyed by string; the dictionary is created once in the constructor and
        /// filled from outside, and CanUncouple reads it.
        /// </summary>
        public Dictionary<string, DeviceViewModel> LinkedDevices { get; }
        public IEnumerable<DeviceViewModel> FilteredDevices
        {
            // Returns a new list built from the current values, so callers iterate a snapshot that
            // does not change if the dictionary does later.
            get => LinkedDevices.Values.ToList();
        }
        public int NumberOfFilteredSubDevice
        {
            // Counts the snapshot, so the value follows LinkedDevices at the moment it is read.
            get => FilteredDevices.Count();
        }


        #endregion
        #endregion Xaml Getter

        #region Xaml Methods

        // Private

        private DrawingBrush GetBatteryIconFromName(string name)
        {
            // High and any unmatched name, including null, share the high-battery icon.
            switch (name)
            {
                case "medium":
                    return Icons.MediumBattery;
                case "low":
                    return Icons.LowBattery;
                case "dead":
                    return Icons.NoBattery;
                case "high":
                default:
                    return Icons.HighBattery;
            }
        }

        
        #endregion Xaml Methods

        #region Context Menu
        // Wakeup
        public bool CanWakeUp
        {
            get
            {
                // An offline device can never be woken. Gateway types (RFNM, ACM and their V2s)
                // can always be woken when online; other devices can be woken unless they are
                // coupling.
                if (!DeviceData.IsOnline) return false;
                if (DeviceData.Type == DeviceEntity.Devicetype.RFNM || DeviceData.Type == DeviceEntity.Devicetype.ACM || DeviceData.Type == DeviceEntity.Devicetype.RFNMV2 || DeviceData.Type == DeviceEntity.Devicetype.ACMV2) return true;
                return !(State == "coupling");
            }
        }
        public void WakeUp()
        {
            Logger.Info($"Device [{Id}]: wakeup order.");
            // Sends the order, then asks the bridge model to update this device so its new state
            // reaches the view.
            GarmeBexHelper.WakeupDevice(Id);
            SoltedorBridgeModel.Instance.UpdateDevice(Id);
        }
        // Open
        public bool CanOpen => DeviceData.IsCoupled && !DeviceData.Data.IsRfnm && DeviceData.IsOnline;
        public void Open()
        {
            Logger.Info($"Device [{Id}]: open order.");
            GarmeBexHelper.OpenDevice(Id);
            SoltedorBridgeModel.Instance.UpdateDevice(Id);
        }
        // Addtagcmd
        public bool CanAddtagcmd => !DeviceData.Data.IsRfnm;
        public void Addtagcmd()
        {
            // Opens the cylinder window on the current entity; CanAddtagcmd keeps RFNM devices
            // out.
            NavManager.Instance.ShowWindow(new CylinderViewModel(DeviceData));
        }
        // Setting
        public bool CanSetting => DeviceData.Data.IsRfnm;
        public void Setting()
        {
            // Passes the view model itself, not just the entity, to the RFNM settings window.
            NavManager.Instance.ShowWindow(new RfnmViewModel(this));
        }
        // Couple
        public bool CanCouple
        {
            get
            {
                // A child can be coupled only when it is new and its parent is found in
                // RootDeviceList and is coupled; a device without a parent only needs to be new.
                // SingleOrDefault throws if the root list holds more than one entry with that Id.
                if (DeviceData?.ParentId != null)
                {
                    DeviceEntity rootDeviceData = DevicesModel.Instance.RootDeviceList.SingleOrDefault(x => x.Id == DeviceData.ParentId);
                    bool canCouple = (State == "new");
                    return (canCouple && rootDeviceData != null && rootDeviceData.IsCoupled);
                }
                return (State == "new");
            }
        }
        public void Couple()
        {
            // Online V2 devices without a parent take a separate path: a BLE scan dialog opens and
            // no confirmation or couple order is sent here.
            if( DeviceData.IsOnline && DeviceData.ParentId == null && DeviceData.Data.IsDeviceV2)
            {
                
                NavManager.Instance.ShowDialog(new ScanListBleViewModel(this));
                return;
            }
            // Other devices need a Yes in the confirmation box before the order is sent; the
            // second argument to CoupleDevice is null on this path.
            if (System.Windows.MessageBox.Show(string.Format(Resources.QuestionCouple, Id), Resources.DeviceCoupling, MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                Logger.Info($"Device [{Id}]: couple order.");
                GarmeBexHelper.CoupleDevice(Id, null);
                SoltedorBridgeModel.Instance.UpdateDevice(Id);
            }
        }
        // Uncouple
        public bool CanUncouple
        {
            get
            {
                // A gateway cannot be uncoupled while any linked child has left the new state;
                // with no children, Any is false and only the gateway's own state counts.
                if (DeviceData.Type == DeviceEntity.Devicetype.RFNM || DeviceData.Type == DeviceEntity.Devicetype.ACM || DeviceData.Type == DeviceEntity.Devicetype.RFNMV2 || DeviceData.Type == DeviceEntity.Devicetype.ACMV2)
                {
                    if (LinkedDevices.Any(x => x.Value.State != "new")) return false;
                }
                // Only synced or out-of-sync devices can be uncoupled, so devices in transitional
                // states are excluded.
                return (State == "synced" || State == "out-of-sync");
            }
        }
        public void Uncouple()
        {
            // Nothing is sent unless the user answers Yes.
            if (System.Windows.MessageBox.Show(string.Format(Resources.QuestionUnCouple, Id), Resources.DeviceDecoupling, MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                Logger.Info($"Device [{Id}]: uncouple order.");
                GarmeBexHelper.UncoupleDevice(Id);
                SoltedorBridgeModel.Instance.UpdateDevice(Id);
            }
        }
        // Restart
        public bool CanRestart { get => State != "new"; }
        public void Restart()
        {
            Logger.Info($"Device [{Id}]: restart order.");
            GarmeBexHelper.RestartDevice(Id);
            SoltedorBridgeModel.Instance.UpdateDevice(Id);
        }
        // Test BLE quality
        public bool CanTestBLEQuality => DeviceData.IsOnline && DeviceData.IsCoupled && (DeviceData.Data.IsCylinderV2 || DeviceData.Data.IsGuard || DeviceData.Data.IsLoq);
        /// <summary>
        /// async void so it can be bound as an action; every exception is caught here because none
        /// can reach a caller. The request goes out with ParentId, and the animation then runs for
        /// the full 2000 ms delay after the response before the device is updated and a failure is
        /// reported.
        /// </summary>
        public async void TestBLEQuality()
        {
            try
            {
                StartSignalTestAnimation();
                Result response = await GarmeBexHelper.BLETest(ParentId);
                Logger.Info($"Device [{Id}]: BLE quality test sent.");
                await Task.Delay(_signalLoadingTime);
                StopSignalTestAnimation();
                SoltedorBridgeModel.Instance.UpdateDevice(Id);
                if (!response.Success)
                {
                    Logger.Error("BLE quality test failed."); 
                    MessageBox.Show(Resources.RequestSendingFailed);
                }
            }
            catch (Exception e)
            {
                // The animation is stopped on errors too, otherwise the timer would keep ticking
                // and TestIcon would keep showing the loading frames.
                StopSignalTestAnimation();
                Logger.Error("BLE quality test failed:", e);
                MessageBox.Show(Resources.RadioTestFailed, Resources.Error, MessageBoxButton.OK);
            }
        }
        // Test radio
        public bool CanTestRadio =>
            DeviceData.IsOnline 
            && (DeviceData.IsCoupled || DeviceData.ProductPower == DeviceEntity.PowerType.MAINS) 
            && !DeviceData.Data.IsCylinderV2 
            && !DeviceData.Data.IsGuard
            && !DeviceData.Data.IsLoq
            && !DeviceData.Data.IsRfnm 
            && !DeviceData.Data.IsAcm;
        /// <summary>
        /// Follows the same sequence as TestBLEQuality, but sends this device's own Id and does not
        /// ask the bridge model to update the device afterwards.
        /// </summary>
        public async void TestRadio()
        {
            try
            {
                StartSignalTestAnimation();
                Result response = await GarmeBexHelper.DeviceTest(Id);
                Logger.Info($"Device [{Id}]: radio test sent.");
                await Task.Delay(_signalLoadingTime);
                StopSignalTestAnimation();
                if (!response.Success)
                {
                    Logger.Error("Radio test failed.");
                    MessageBox.Show(Resources.RequestSendingFailed);
                }
            }
            catch (Exception e)
            {
                StopSignalTestAnimation();
                Logger.Error("Radio test failed:", e);
                MessageBox.Show(Resources.RadioTestFailed, Resources.Error, MessageBoxButton.OK);
            }
        }
        // Test Ping
        public bool CanTestPing => DeviceData.IsOnline && (DeviceData.Data.IsRfnm || DeviceData.Data.IsAcm);
        public async void TestPing()
        {
            try
            {
                // Pings the entity's network address and shows the result status in a message box;
                // unlike the other tests, no animation is run.
                ResultEntity Result = await GarmeBexHelper.PingTest(DeviceData.Details.NetworkAddress);
                MessageBox.Show(Resources.PingTestOn + " " + DeviceData.Details.NetworkAddress + "\n" + Result.Status);
                Logger.Info($"Device [{Id}]: Ping test on address [{DeviceData.Details.NetworkAddress}] with result: {Result.Status}.");
            }
            catch (Exception e)
            {
                Logger.Error("Ping test failed:", e);
                MessageBox.Show(Resources.RequestSendingFailed, Resources.Error, MessageBoxButton.OK);
            }
        }
        // forget
        public bool CanForget => State == "new" ;
        public void Forget()
        {
            // After a Yes, the removal result is handled by RefreshAfterRemoveDevice, which is
            // passed as a callback.
            if (System.Windows.MessageBox.Show(string.Format(Resources.QuestionForget,Id), Resources.ForgetDevice, MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                Logger.Info($"Device [{Id}]: forget order.");
                GarmeBexHelper.ForgetDevice(Id, RefreshAfterRemoveDevice, false);
            }
        }
        private void RefreshAfterRemoveDevice(Result result)
        {
            // On success the bridge model runs its whole update routine instead of updating this
            // single device, since the device is being removed.
            if (result.Success)
                SoltedorBridgeModel.Instance.UpdateRoutine();
            else
                MessageBox.Show(Resources.ErrorDeviceNotDeleted);
        }
        #endregion Context Menu
        public void OnItemDoubleClick()
        {
            // Double-clicks on unselected nodes or on RFNM devices are ignored; others open the
            // cylinder view as a dialog, whereas Addtagcmd opens it as a window.
            if (!IsSelected || DeviceData.Data.IsRfnm) return;

            NavManager.Instance.ShowDialog(new CylinderViewModel(DeviceData));
        }
        private string GetTimeSpan()
        {
            // Measures from DateTime.UtcNow back to LastActivity. Below one day it reports rounded
            // hours, for example 5.6 h gives 6 Hours and 0.4 h gives 0 Hour. Otherwise it reports
            // rounded days, for example 1.4 days gives 1 Day and 2.6 days gives 3 Days.
            var diff = DateTime.UtcNow - LastActivity;
            if (diff.TotalDays < 1)
            {
                // Math.Round rounds halves to even by default, so 2.5 hours gives 2. A difference
                // of 23.7 hours is still under one day and shows as 24 Hours.
                int hours = (int)Math.Round(diff.TotalHours);
                if (hours <= 1) return $"{hours} {Resources.Hour}";
                return $"{hours} {Resources.Hours}";
            }
            int days = (int)Math.Round(diff.TotalDays);
            if (days <= 1) return $"{days} {Resources.Day}"; ;
            return $"{days} {Resources.Days}"; 
        }
    }
}
