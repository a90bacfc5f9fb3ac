using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;

using Caliburn.Micro;

using GarmeBex;
using GarmeBex.Entities;

using DrareRio.Custom;
using DrareRio.Entities;
using DrareRio.Interfaces;
using DrareRio.Resources;
using DrareRio.Services;
#if SOLTEDOR4K
using DrareRio.Views.Dialogs;
#else
using DrareRio.Views;
#endif


namespace DrareRio.ViewModel
{
    public partial class DeviceViewModel : Screen
    {
        private static bool rootExpanded;
        private bool isExpanded;

        #region Properties
        public DeviceEntity DeviceData { get; set; }

        #region Static Properties
        public static string BleQualityTestedToken { get; set; }

        public static bool RootExpanded
        {
            get => rootExpanded;
            set
            {
                rootExpanded = value;
                DevicePanelService.Instance.numberOfExpandedDevices = rootExpanded ? DevicePanelService.Instance.numberOfDevices : 0;
            }
        }
        #endregion
        #region General
        public string Id => DeviceData.Identifier;
        public string Name => DeviceData.Name;
        public string ParentId => DeviceData.ParentId;
        public string ParentName => DeviceService.Instance.GetParentName(this);
        public string State => DeviceData.State.ToString();
        public string StateText => string.Format(Resources.Devices_State, Resources.ResourceManager.GetString($"T_{State}"));
        public string AccessMode => DeviceData.AccessMode.ToString();
        public DateTime LastActivity => DeviceData.LastActivity;
        #endregion
        #region Device Type
        public DeviceEntity.Devicetype DataType => DeviceData.DataType;
        public string Type => !Id.StartsWith("C") && !Id.StartsWith("R") && !Id.StartsWith("S") ? string.Empty : DataType.ToString().ToUpper();
        #endregion
        #region General Tests
        public string BatteryLevel => DeviceData.Alimentation.LevelPercent.ToString();
        public DrawingBrush BatteryState => DeviceData.Alimentation.Icon;
        public DrawingBrush DeviceIcon => DeviceData.GetOnlineIcon();
        public DrawingBrush BLEQualityIcon => DeviceData.BLEQualityDiagnostic.Icon;
        public DrawingBrush TestIcon => DeviceData.RadioQualityDiagnostic.Icon;
        public DrawingBrush SignalLoadingIcon => DrawingIcons.SignalLoadingIcon;
        public SolidColorBrush BorderColor => DeviceData.DeviceStatusColor;
        public SolidColorBrush OverlayColor => BorderColor;
        public SolidColorBrush TextColor => string.IsNullOrEmpty(BorderColor.ToString()) ? new SolidColorBrush(Colors.White) : BorderColor;
        public SolidColorBrush StatusColor => DeviceData.State == DeviceEntity.DeviceStatus.Online ? new SolidColorBrush(Colors.LightGreen) : new SolidColorBrush(Colors.Gray);
        public bool IsExpanded
        {
            get => isExpanded;
            set
            {
                isExpanded = value;
                if (isExpanded)
                {
                    rootExpanded = value;
                    DevicePanelService.Instance.numberOfExpandedDevices++;
                }
                else
                {
                    DevicePanelService.Instance.numberOfExpandedDevices--;
                }
            }
        }
        public bool IsSelected { get; set; }
        public string ToolTip => $"{DataType} {Id}" + $"\n" + $"{Name}" + $"\n"
                                 + string.Format(Resources.Devices_State, Resources.ResourceManager.GetString($"T_{State}")) + $"\n"
                                 + string.Format(Resources.Devices_Access, Resources.ResourceManager.GetString($"T_{AccessMode}")) + $"\n"
                                 + string.Format(Resources.Devices_DateTime, LastActivity);
        public string ToolTipBattery => string.Format(Resources.Devices_Level, BatteryLevel) + $"%" + $"\n"
                     + string.Format(Resources.Devices_State, Resources.ResourceManager.GetString($"T_{DeviceData.Alimentation.State}"));
        public string ToolTipTestPing => $"{Resources.Devices_Ping}" + $"\n"
                          + string.Format(Resources.Devices_Quality, Resources.ResourceManager.GetString($"T_{DeviceData.PingDiagnostic.Quality}")) + $"\n"
                          + string.Format(Resources.Devices_Success, DeviceData.PingDiagnostic.Percent) + $"%" + $"\n"
                          + string.Format(Resources.Devices_DateTime, DeviceData.PingDiagnostic.DateTime);

        public string ToolTipTestRadio => $"{Resources.Devices_RadioChannel}" + $"\n"
                                          + string.Format(Resources.Devices_Quality, Resources.ResourceManager.GetString($"T_{DeviceData.RadioQualityDiagnostic.Quality}")) + $"\n"
                                          + string.Format(Resources.Devices_Success, DeviceData.RadioQualityDiagnostic.Percent) + $"%" + $"\n"
                                          + string.Format(Resources.Devices_DateTime, DeviceData.RadioQualityDiagnostic.DateTime);
        public string ToolTipBLEQuality => $"{Resources.Devices_QualityBluetooth}" + $"\n"
                                           + string.Format(Resources.Devices_Quality, Resources.ResourceManager.GetString($"T_{DeviceData.BLEQualityDiagnostic.Quality}")) + $"\n"
                                           + string.Format(Resources.Devices_Success, DeviceData.BLEQualityDiagnostic.Percent) + $"%" + $"\n"
                                           + string.Format(Resources.Devices_DateTime, DeviceData.BLEQualityDiagnostic.DateTime);

        #endregion
        public Dictionary<string, DeviceViewModel> LinkedDevices { get; internal set; }
        public IEnumerable<DeviceViewModel> FilteredDevices => LinkedDevices.Values.Where(_ => _.IsSelected);
        public int NumberOfFilteredSubDevice => LinkedDevices.Values.Where(_ => _.IsSelected).Count();
        #endregion
        #region Events

        #endregion
        #region Methods
        public void RefreshDevice(DeviceEntity device)
        {
            var thResume = DevicePanelService.Instance.numberOfExpandedDevices;
            DeviceData = device;
            IsExpanded = thResume > 0;
            NotifyOfPropertyChange(() => DeviceIcon);
            RootExpanded = thResume > 0;
            DevicePanelService.Instance.numberOfExpandedDevices = thResume;
        }
        public bool CanWakeUp => DeviceData.DeviceStatus.wakeUp;
        public void WakeUp() => DeviceWakeUp();

        public bool CanOpen => DeviceData.DeviceStatus.open;
        public void Open() => DeviceOpen();

        public bool CanAddtagcmd => DeviceData.DeviceStatus.addTag;
        public void Addtagcmd() => Addtgcommand();

        public bool CanSetting => DeviceData.DeviceStatus.setting;
        public void Setting() => DeviceSetting();

        public bool CanCouple => true;
        public void Couple() => DeviceCouple();

        public bool CanUncouple => true;
        public void Uncouple() => DeviceUncouple();

        public bool CanRestart => DeviceData.DeviceStatus.Restart;
        public void Restart() => DeviceService.Instance.RestartDevice(this.DeviceData);

        public bool CanTestBLEQuality => DeviceData.DataType != DeviceEntity.Devicetype.D && DeviceData.DataType != DeviceEntity.Devicetype.O;
        public async void TestBLEQuality()
        {
            var res = await DeviceService.Instance.LaunchBleTestAsync(DeviceData);
            if (res == Result.Succeed)
            {
                BleQualityTestedToken = DeviceData.Identifier;
                await DeviceService.Instance.GetBLESignalStrengthAsync(Id);
                DeviceService.Instance.UpdateDeviceInformation(DeviceData);
                NotifyOfPropertyChange(() => BLEQualityIcon);
                NotifyOfPropertyChange(() => ToolTipBLEQuality);
                DeviceService.Instance.SetDeviceAttributes(this);

            }
        }

        public bool CanTestRadio => DeviceData.DataType == DeviceEntity.Devicetype.D || DeviceData.DataType == DeviceEntity.Devicetype.O;
        public async void TestRadio()
        {
            var res = await DeviceService.Instance.InitRadioAsync(DeviceData);
            if (res == Result.Succeed)
            {
                await DeviceService.Instance.LaunchRadioTestAsync(DeviceData);
            }
        }

        public bool CanTestPing => DeviceData.DataType == DeviceEntity.Devicetype.D || DeviceData.DataType == DeviceEntity.Devicetype.O;
        public async void TestPing()
        {
            var res = await DeviceService.Instance.LaunchPingTestAsync(DeviceData);
            if (res.Status == Result.Succeed)
            {
                DeviceData.PingDiagnostic.DateTime = DateTime.UtcNow;
                DeviceData.PingDiagnostic.Percent = res.Percent;
            }
        }

        public bool CanForget => DeviceData.DeviceStatus.Forget;
        public void Forget() => DeviceService.Instance.ForgetDevice(this.DeviceData);
        #region Commands
        public void OnItemDoubleClick()
        {
            IsExpanded = !IsExpanded;
        }
        #endregion
        #endregion
    }
}
