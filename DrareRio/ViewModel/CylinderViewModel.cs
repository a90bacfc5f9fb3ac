/*
 * Backs the detail screen for one device. The constructor sends asynchronous GarmeBexHelper
 * requests for configuration, custom data, pack id, OSS doors, external readers, input
 * configuration, tags and multi-user settings, and each named callback copies its answer into
 * bindable properties. Most display properties are computed from the shared _device entity on
 * every read, so an empty-name NotifyOfPropertyChange re-evaluates all of them at once. Three
 * one-shot flags decide which editable sections a refresh may overwrite, so saving one section
 * does not wipe unsaved edits in another. Commands send edits back and report through
 * DisplayResult, ConfigUpdate or PackIdUpdate, and the last two reload the screen on success.
 */
using Caliburn.Micro;
using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.Resources;
using DrareRio.ViewModel.Popups;
using Prism.Commands;
using Seal.Logging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// Screen for one device. It loads configuration, custom data, pack id, OSS doors, readers, I/O
    /// and tags through GarmeBexHelper callbacks, and sends the edits back.
    /// </summary>
    public class CylinderViewModel : Screen
    {
        /// <summary>
        /// The entity every computed property reads. It is assigned once in the constructor and
        /// never replaced, so the whole screen stays bound to this one device for its lifetime.
        /// </summary>
        private readonly DeviceEntity _device;
        /// <summary>
        /// The configuration copied by the last response that arrived while bGetDeviceConfiguration
        /// was raised. OSSConfigText reads it, and its null-conditional access covers the time
        /// before that first response.
        /// </summary>
        private DeviceConfiguration _config;
        /// <summary>
        /// The pack id response the editable pack id fields were last filled from. SubmitPackId
        /// sends the fields, not this copy, so edits in the form are what go out.
        /// </summary>
        private PackId _packid_config;

        /// <summary>
        /// Wanted network settings, edited in place by DeviceIp, Netmask, Gateway and the two DHCP
        /// checks. Submit sends this same object, so there is no separate copy step between the
        /// form and the request.
        /// </summary>
        private readonly DeviceNetwork _deviceNetwork;
        /// <summary>
        /// Starts as an empty list, so Count, Any and the filtered view work before the first tag
        /// response. GetCurrentTags later replaces it with a deferred query over the response.
        /// </summary>
        private IEnumerable<TagPermissionViewModel> _listOfTagPermissions = new List<TagPermissionViewModel>();

        /// <summary>
        /// Drives the signal-test animation. A DispatcherTimer ticks on the dispatcher of the
        /// thread that created it, which here is the thread that constructs this view model.
        /// </summary>
        private readonly DispatcherTimer _cylinderRotationTimer = new DispatcherTimer();
        /// <summary>
        /// Backing field for AutoDetectIsChecked. Its setter is the only code in this class that
        /// changes it.
        /// </summary>
        private bool _autoDetectIsChecked;

        //Flags to know if it's the first time getting configurations (or after a refresh that we update informations)
        private bool bGetDeviceConfiguration;
        /// <summary>
        /// Raised by the constructor and by RefreshDevicePackId, and lowered by GetPackId once it
        /// has copied a non-null response into the fields.
        /// </summary>
        private bool bGetPackId;
        /// <summary>
        /// Raised by the constructor and by RefreshDeviceScreen, and lowered by
        /// GetExternalReadersConfiguration after it copies the three reader values.
        /// </summary>
        private bool bGetExternalReadersConfiguration;

        /// <summary>
        /// Entries for the OSS door picker. BuildOSSDoorList clears and refills this same instance
        /// on every call, and the OSSDoors property always returns it.
        /// </summary>
        private List<string> _OSSDoors;

        /// <summary>
        /// Cached from the bridge model when the constructor runs. RefreshDevice and
        /// GetDeviceCustomData call GetApiVersion again instead of reading this field.
        /// </summary>
        private int _apiVersion;

        /// <summary>
        /// Set only by GetInputConfiguration and sent as it stands by SubmitIO. It stays null until
        /// a response arrives, and it is never requested for types other than ACM and ACMV2.
        /// </summary>
        private InputConfig _inputConfig;

        /// <summary>
        /// The device is required. All initial requests start here, and their callbacks fill the
        /// fields as they arrive.
        /// </summary>
        public CylinderViewModel(DeviceEntity device)
        {
            // Every other member dereferences _device, so a null device is rejected before any
            // request is sent.
            if (device == null)
            {
                throw new ArgumentNullException("device");
            }
            //At the beginning, we always try to get configurations
            bGetDeviceConfiguration = true;
            bGetPackId = true;
            bGetExternalReadersConfiguration = true;

            _device = device;
            // For a GUARDIAN the screen asks to close itself, but the constructor does not stop
            // here: every request and setup step below still runs.
            if (_device.Type == DeviceEntity.Devicetype.GUARDIAN)
            {
                TryCloseAsync();
            }

            // Set to empty, not null: the TagPermissions filter passes it to Contains, and an
            // empty value lists all tags.
            TagId = string.Empty;
            // The window title joins the localized type name with the device id. For a type with
            // no case in DeviceName, the name part is null and string.Format prints nothing in its
            // place.
            DisplayName = string.Format("SOLTEDOR'Ploy - {0} {1}", DeviceName, _device.Id);

            // The view runs this command on unload to drop the event-list subscription taken
            // further down.
            WindowUnloadedCommand = new DelegateCommand(OnWindowUnloaded);

            // Loading starts visible. That blocks AddTag and hides the empty-tags message until
            // GetCurrentTags receives a non-null list.
            LoadingVisibility = Visibility.Visible;

            // The name box starts read-only with only the modify button shown. ModifyName switches
            // to the editing look, and ApplyName and CancelName restore these values.
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Hidden;
            CancelNameVisibility = Visibility.Hidden;
            NameForeground = "LightGray";
            NameBackground = "Transparent";

            // Cached before the version checks below. A bridge version that is not a whole number
            // reads as 1.
            _apiVersion = GetApiVersion();

            // Shows the entity's name at once. The custom-data request two lines down overwrites
            // it with TpsName when that answer arrives.
            Name = _device.Name;
            // Results come back through the named callbacks, not as return values. The callbacks
            // fill the fields and send the notifications that refresh the view.
            GarmeBexHelper.GetDeviceConfiguration(_device.Id, GetDeviceConfiguration);
            GarmeBexHelper.GetDeviceCustomData(_device.Id, GetDeviceCustomData);

            // Pack id needs API version 14.
            if (_apiVersion >= 14)
            {
                GarmeBexHelper.GetPackId(_device.Id, GetPackId);
            }
            // Created before the door request, so BuildOSSDoorList always has a list to clear and
            // fill.
            _OSSDoors = new List<string>();
            GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);

            // Only ACM reads its reader configuration here.
            if (_device.Type == DeviceEntity.Devicetype.ACM)
            {
                // The reader fields are filled from this answer, because
                // bGetExternalReadersConfiguration is still raised at this point.
                GarmeBexHelper.GetExternalReaders(_device.Id, GetExternalReadersConfiguration);
            }

            // The I/O choice lists exist only for ACM and ACMV2; for other types these collections
            // stay null. Input configuration is requested on a separate thread.
            if (_device.Type == DeviceEntity.Devicetype.ACM || _device.Type == DeviceEntity.Devicetype.ACMV2)
            {
                // Choices for the function of an input. They are kept as literal strings rather
                // than resource lookups, so each choice is that exact text.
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

                // Choices for the function of an output, held as literal strings in the same way.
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

                // Choices for the mode of an input: normally opened or normally closed, each with
                // or without edge triggering.
                Modes = new ObservableCollection<string>();
                Modes.Add("normally-opened");
                Modes.Add("normally-closed");
                Modes.Add("normally-opened-edge-triggering");
                Modes.Add("normally-closed-edge-triggering");

                // Choices for whether an I/O entry depends on an input state.
                DependOnInput = new ObservableCollection<string>();
                DependOnInput.Add("none");
                DependOnInput.Add("set");
                DependOnInput.Add("unset");

                // The thread is neither stored nor joined. Its only job is to start the
                // input-configuration request through OnWindowLoaded, off the thread running this
                // constructor.
                Thread t = new Thread(OnWindowLoaded);
                t.Start();
            }

            // From API version 11 the bulk call is used. RefreshDevice always uses
            // GetPermissionByDevice.
            if (_apiVersion >= 11)
            {
                // Both calls report to GetCurrentTags, which swaps in the tag list and hides the
                // loading indicator.
                GarmeBexHelper.GetPermissionByDeviceBulk(_device.Id, GetCurrentTags);
            }
            else
            {
                GarmeBexHelper.GetPermissionByDevice(_device.Id, GetCurrentTags);
            }

            // Paired with the removal in OnWindowUnloaded and Close.
            EventsManager.Instance.AllEventListUpdate += EventList_Update;

            // Network edits work on this object, which is keyed by the device id. Its wanted
            // values start from the device details when those exist, and Submit sends it back.
            _deviceNetwork = new DeviceNetwork()
            {
                Id = _device.Id
            };

            // Without details nothing is copied, and the wanted fields keep whatever a new
            // DeviceNetwork starts with.
            if (_device.Details != null)
            {
                // A missing DisableDhcp means DHCP stays on.
                if (_device.Details.DisableDhcp != null)
                {
                    _deviceNetwork.WantedDisableDHCP = (bool)_device.Details.DisableDhcp;
                }
                else
                {
                    _deviceNetwork.WantedDisableDHCP = false;
                }
                // Address, mask and gateway are copied as text with no parsing or validation. The
                // network properties below edit these same strings.
                _deviceNetwork.WantedNetworkIp = _device.Details.NetworkAddress;
                _deviceNetwork.WantedNetworkSubmask = _device.Details.NetworkMask;
                _deviceNetwork.WantedNetworkGateway = _device.Details.NetworkGateway;
            }

            //RFNM
            Clear();

            // Defaults for the history query: sequence "0", a count of "15", and the current
            // moment for both dates. GetEvents widens the dates to whole days.
            Sequence = "0";
            Count = "15";
            From = DateTime.Now;
            To = DateTime.Now;
            // A blank selection matches the blank first entry that BuildOSSDoorList adds. The
            // picker therefore starts on "no door" until a door matching the device's OSS config
            // is found.
            SelectedOSSDoor = "";

            // The history pane shows its empty message until DisplayEventsHistory receives a
            // non-null result.
            EmptyEventsHistoryMessageVisibility = Visibility.Visible;

            // Multi-user settings exist only for Guard and Loq.
            if (_device.Data.IsGuard || _device.Data.IsLoq)
            {
                // The multi-user request uses Id, which returns the same device id as _device.Id.
                MultiUserVisibility = Visibility.Visible;
                GarmeBexHelper.GetMultiUser(Id, GetCurrentMultiUserConfig);
            }
            else
            {
                MultiUserVisibility = Visibility.Collapsed;
            }

            // One animation frame every 150 ms.
            _cylinderRotationTimer.Interval = TimeSpan.FromMilliseconds(150);
            // Each tick advances one frame. The timer runs only between StartSignalTestAnimation
            // and StopSignalTestAnimation.
            _cylinderRotationTimer.Tick += SignalTestAnimation_Tick;
        }

        //I/O
        public InputConfig IOConfig
        {
            // Null until the input-configuration answer arrives, and for device types that never
            // request it.
            get { return _inputConfig; }
        }

        //Cylinder
        private Visibility _cylinderVisibility;
        /// <summary>
        /// CylinderVisibility and RfnmOnlineVisibility switch between the device panel and the RFNM
        /// picker. Clear, ChangeRFNM and SetOnline always set them as an opposite pair.
        /// </summary>
        public Visibility CylinderVisibility
        {
            get { return _cylinderVisibility; }
            set
            {
                if (_cylinderVisibility == value)
                {
                    return;
                }
                _cylinderVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(CylinderVisibility)));
            }
        }

        private Visibility _rfnmOnlineVisibility;
        /// <summary>
        /// Visible while the RFNM picker has replaced the device panel. It is set only through
        /// Clear, ChangeRFNM and SetOnline.
        /// </summary>
        public Visibility RfnmOnlineVisibility
        {
            get { return _rfnmOnlineVisibility; }
            set
            {
                if (_rfnmOnlineVisibility == value)
                {
                    return;
                }
                _rfnmOnlineVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(RfnmOnlineVisibility)));
            }
        }

        public Visibility OnLineSwitchVisibility
        {
            get
            {
                // The online switch shows only for a synced device that is offline.
                // OffLineSwitchVisibility is the reverse, for one that is online.
                if (_device.IsOnline || State != "synced")
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility OffLineSwitchVisibility
        {
            get
            {
                // Visible only for a synced device that is online, the case where SetOffLine
                // applies.
                if (!_device.IsOnline || State != "synced")
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Builds a new filtered query and default view on every read, so the picker shows the
        /// model's list as it stands when the binding reads it.
        /// </summary>
        public ICollectionView OnlineRfnms
        {
            get
            {
                if (_device.Data.IsCylinderV2 || _device.Data.IsGuard || _device.Data.IsLoq)
                {
                    if (DevicesModel.Instance.RfnmV2List == null)
                    {
                        return null;
                    }

                    // Devices in new, coupling or decoupling state are left out, and so is the
                    // current parent. Cylinder V2, Guard and Loq pick from the V2 list. A null
                    // list gives a null view.
                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmV2List.Where(x => x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling" && x.Id != _device.Data.ParentId));
                }
                else
                {

                    if (DevicesModel.Instance.RfnmList == null)
                    {
                        return null;
                    }

                    // Every other type picks from RfnmList with the same status and parent filter.
                    return CollectionViewSource.GetDefaultView(DevicesModel.Instance.RfnmList.Where(x => x.Status != "new" && x.Status != "coupling" && x.Status != "decoupling" && x.Id != _device.Data.ParentId));
                }
            }
        }

        /// <summary>
        /// TagPermissions is not cached. The TagId setter and OnTagIdChanged announce it, and the
        /// grid then reads a freshly filtered view.
        /// </summary>
        public ICollectionView TagPermissions
        {
            // Case-sensitive substring filter on TagId; an empty TagId matches every tag. TagId
            // must not be null here, since Contains throws on a null argument.
            get { return CollectionViewSource.GetDefaultView(_listOfTagPermissions.Where(x => x.TagId.Contains(TagId))); }
        }

        public bool AutoDetectIsChecked
        {
            get { return _autoDetectIsChecked; }
            set
            {
                if (_autoDetectIsChecked == value)
                {
                    return;
                }
                _autoDetectIsChecked = value;
                // ToggleColor and ToggleText are both derived from this flag, so each is announced
                // whenever the flag flips.
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ToggleColor)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ToggleText)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(AutoDetectIsChecked)));
                // An empty property name refreshes every binding on this view model.
                this.NotifyOfPropertyChange("");
            }
        }

        /// <summary>
        /// Maps the device type to a localized name. ACMV2 has no case here and gives null,
        /// although DeviceIcon does map it.
        /// </summary>
        public string DeviceName
        {
            get
            {
                switch (_device.Type)
                {
                    case DeviceEntity.Devicetype.CYLINDER:
                        return Properties.Resources.Cylinder;
                    case DeviceEntity.Devicetype.GUARDIAN:
                        return Properties.Resources.Guardian;
                    case DeviceEntity.Devicetype.ACM:
                        return Properties.Resources.Acm;
                    case DeviceEntity.Devicetype.RFNM:
                        return Properties.Resources.Rfnm;
                    case DeviceEntity.Devicetype.PROV2:
                        return Properties.Resources.CylinderV2;
                    case DeviceEntity.Devicetype.GUARD:
                        return Properties.Resources.Guard;
                    case DeviceEntity.Devicetype.LOQ:
                        return Properties.Resources.Loq;
                    case DeviceEntity.Devicetype.UNKNOWN:
                        return Properties.Resources.Unknown;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// The raw status text. The Can and visibility properties compare it with literal values
        /// such as "new", "synced" and "coupling".
        /// </summary>
        public string State
        {
            get { return _device.Status; }
        }

        public string AccessMode
        {
            get
            {
                string mode;
                // With the null-conditional access, a missing device or device state lands in the
                // default case and shows as unknown.
                switch (_device?.State?.AccessMode)
                {
                    case "Normal":
                        mode = Properties.Resources.Normal;
                        break;
                    case "PermanentClosing":
                        mode = Properties.Resources.PermanentlyClosed;
                        break;
                    case "PermanentOpening":
                        mode = Properties.Resources.PermanentlyOpen;
                        break;
                    case "TemporaryRelease":
                        mode = Properties.Resources.TemporaryRelease;
                        break;
                    default:
                        mode = Properties.Resources.Unknown;
                        break;
                }

                // Any access mode not listed, including null, shows as unknown.
                return string.Format("{0}: {1}", Properties.Resources.AccessMode, mode);
            }
        }

        public string OSSConfigText
        {
            // The label comes first because the arguments are swapped in the format string.
            get { return string.Format("{1}: {0}", string.IsNullOrEmpty(_config?.OSSConfig) ? Properties.Resources.Undefined : _config.OSSConfig, Properties.Resources.PanelOSSConfiguration); }
        }

        public string LastActivity
        {
            // With no state, DateTime.MinValue is shown. "g" is the culture's short date plus
            // short time.
            get { return string.Format("{1}: {0:g}", _device.State != null ? _device.State.LastActivity.ToLocalTime() : DateTime.MinValue, Properties.Resources.LastActivity); }
        }

        private TagPermissionViewModel _selectedTagPermission;
        /// <summary>
        /// The row chosen in the tag grid. DeleteTagFromList and ModifyTagFromList do nothing while
        /// it is null, and each clears it after a successful change.
        /// </summary>
        public TagPermissionViewModel SelectedTagPermission
        {
            get { return _selectedTagPermission; }
            set
            {
                if (Equals(_selectedTagPermission, value))
                {
                    return;
                }
                _selectedTagPermission = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedTagPermission)));
            }
        }

        public SolidColorBrush ToggleColor
        {
            get
            {
                return !AutoDetectIsChecked ? MyColors.Third : MyColors.Green_007E2E;
            }
        }

        public string ToggleText
        {
            get
            {
                return !AutoDetectIsChecked ? "OFF" : "ON";
            }
        }

        public ICollectionView Events
        {
            // Only this device's events, in reverse of the manager's order. It is re-evaluated on
            // every read, and EventList_Update triggers that.
            get { return CollectionViewSource.GetDefaultView(EventsManager.Instance.AllEvents.Where(x => x.Device == _device.Id).Reverse()); }
        }

        private ICollectionView _eventsHistoryView;
        /// <summary>
        /// DisplayEventsHistory replaces this whole view after each history query. The setter
        /// notifies only when the view object is a different one.
        /// </summary>
        public ICollectionView EventsHistory
        {
            get { return _eventsHistoryView; }
            set
            {
                if (Equals(_eventsHistoryView, value))
                {
                    return;
                }
                _eventsHistoryView = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(EventsHistory)));
            }
        }

        private Event _selectedEvent;
        public Event SelectedEvent
        {
            get { return _selectedEvent; }
            set
            {
                if (Equals(_selectedEvent, value))
                {
                    return;
                }
                _selectedEvent = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedEvent)));
            }
        }

        /// <summary>
        /// Shows "Unknown" when the entity has no firmware data in its details.
        /// </summary>
        public string Version
        {
            get { return string.Format("v: {0}", _device?.Details?.FirmwareData != null ? _device.Data.Details.FirmwareData.FirmwareVersion : "Unknown"); }
        }

        /// <summary>
        /// Empty text for an uncoupled device. A coupled device shows its body number, or the
        /// undefined label when the body number is null.
        /// </summary>
        public string BodyNumber
        {
            get
            {
                if (_device.IsCoupled)
                {
                    return string.Format("{0}: {1}", Properties.Resources.BodyNumber, _device != null && _device.Details != null && _device.Details.ProductionData.BodyNumber != null ? _device.Data.Details.ProductionData.BodyNumber : Properties.Resources.Undefined);
                }
                return "";
            }
        }

        private string _tagId;
        /// <summary>
        /// Filter text for the tag grid. A change re-announces the filtered view and the
        /// placeholder, which shows only while this text is null or empty.
        /// </summary>
        public string TagId
        {
            get { return _tagId; }
            set
            {
                // Ordinal comparison, so a change in letter case counts as a new filter. This
                // matches the case-sensitive Contains used by TagPermissions.
                if (string.Equals(_tagId, value, StringComparison.Ordinal))
                {
                    return;
                }
                _tagId = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TagPermissions)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(PlaceholderVisibility)));
                OnTagIdChanged();
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TagId)));
            }
        }

        /// <summary>
        /// AddTagVisibility and VisibleIfCoupled apply the same test: tag editing is offered only
        /// for a coupled device.
        /// </summary>
        public Visibility AddTagVisibility
        {
            get
            {
                if (!IsCoupled)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility VisibleIfCoupled
        {
            get
            {
                if (!IsCoupled)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Access mode controls show in the four operating states: synced, out-of-sync, syncing and
        /// missing. In the same states CanNormal, CanOpenPermanently and CanClosePermanently are
        /// true.
        /// </summary>
        public Visibility AccessModeVisibility
        {
            get
            {
                if (State != "synced" && State != "out-of-sync" && State != "syncing" && State != "missing")
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Uses the same four states as AccessModeVisibility and CanReprogram.
        /// </summary>
        public Visibility ConfigButtonVisibility
        {
            get
            {
                if (State != "synced" && State != "out-of-sync" && State != "syncing" && State != "missing")
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Network settings show only for a network-type device that is online. A null device also
        /// hides them, through the null-conditional access.
        /// </summary>
        public Visibility NetworkVisibility
        {
            get
            {
                if (_device?.ProductType != DeviceEntity.NetworkType.NETWORK || !_device.IsOnline)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// The external readers panel shows for both ACM and ACMV2.
        /// </summary>
        public Visibility ExternalReadersVisibility
        {
            get
            {
                if (_device.Type != DeviceEntity.Devicetype.ACM && _device.Type != DeviceEntity.Devicetype.ACMV2)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility OSSVisibility
        {
            get
            {
                double val;
                // The firmware version is parsed as one decimal number with a dot, with no sign
                // and no thousands separator. "3.5" and "3.6" show the panel and "3.4" hides it. A
                // missing or multi-dot version such as "3.6.1" fails to parse and hides it.
                // OSSWarningVisibility is the exact opposite.
                if (double.TryParse(
                    _device?.Data?.Details?.FirmwareData?.FirmwareVersion,
                    NumberStyles.AllowDecimalPoint,
                    CultureInfo.GetCultureInfo("en-EN"),
                    out val) && val >= DeviceEntity.DeviceOssMinVersion)
                {
                    return Visibility.Visible;
                }
                return Visibility.Hidden;
            }
        }

        public Visibility OSSWarningVisibility
        {
            get {
                double val;
                if (!double.TryParse(
                    _device?.Data?.Details?.FirmwareData?.FirmwareVersion,
                    NumberStyles.AllowDecimalPoint,
                    CultureInfo.GetCultureInfo("en-EN"),
                    out val) || val < DeviceEntity.DeviceOssMinVersion)
                {
                    return Visibility.Visible;
                }
                return Visibility.Hidden;
            }
        }

        /// <summary>
        /// The pack id detail fields show only while the enable box is ticked. The
        /// EnablePackIdCheck setter announces this property on each change.
        /// </summary>
        public Visibility EnablePackIdVisibility
        {
            get
            {
                if (EnablePackIdCheck == false)
                {
                    return Visibility.Hidden;
                }
                return Visibility.Visible;
            }
        }

        private string _selectedOSSDoor;
        /// <summary>
        /// Holds the exact text of one OSSDoors entry. SetConfig pulls the "SiteId.DoorId" pair
        /// back out of that text before sending.
        /// </summary>
        public string SelectedOSSDoor
        {
            get { return _selectedOSSDoor; }
            set
            {
                if (string.Equals(_selectedOSSDoor, value, StringComparison.Ordinal))
                {
                    return;
                }
                _selectedOSSDoor = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedOSSDoor)));
            }
        }

        /// <summary>
        /// Always the same list instance. Because List&lt;T&gt; raises no change events,
        /// BuildOSSDoorList announces this property by name after each refill.
        /// </summary>
        public List<string> OSSDoors
        {
            get { return _OSSDoors; }
        }

        private int _openDelay;
        /// <summary>
        /// An editable configuration field. GetDeviceConfiguration fills it and SetConfig sends it,
        /// and the week and delay fields below follow the same path.
        /// </summary>
        public int OpenDelay
        {
            get { return _openDelay; }
            set
            {
                if (_openDelay == value)
                {
                    return;
                }
                _openDelay = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(OpenDelay)));
            }
        }

        private bool _enablePackIdCheck;
        public bool EnablePackIdCheck
        {
            get { return _enablePackIdCheck; }
            set
            {
                if (_enablePackIdCheck == value)
                {
                    return;
                }
                _enablePackIdCheck = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(EnablePackIdVisibility)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(EnablePackIdCheck)));
            }
        }

        private bool _whiteListCheck;
        /// <summary>
        /// SubmitPackId sends this as the text "true" or "false" when pack id is enabled, and as an
        /// empty string when pack id is disabled.
        /// </summary>
        public bool WhiteListCheck
        {
            get { return _whiteListCheck; }
            set
            {
                if (_whiteListCheck == value)
                {
                    return;
                }
                _whiteListCheck = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WhiteListCheck)));
            }
        }

        private string _contactLessId;
        public string ContactLessId
        {
            get { return _contactLessId; }
            set
            {
                if (string.Equals(_contactLessId, value, StringComparison.Ordinal))
                {
                    return;
                }
                _contactLessId = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ContactLessId)));
            }
        }

        private string _zoneId;
        public string ZoneId
        {
            get { return _zoneId; }
            set
            {
                if (string.Equals(_zoneId, value, StringComparison.Ordinal))
                {
                    return;
                }
                _zoneId = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ZoneId)));
            }
        }

        private string _masterKey;
        /// <summary>
        /// SubmitPackId accepts this only when it is empty or exactly 32 characters long. Any other
        /// length stops the whole submission.
        /// </summary>
        public string MasterKey
        {
            get { return _masterKey; }
            set
            {
                if (string.Equals(_masterKey, value, StringComparison.Ordinal))
                {
                    return;
                }
                _masterKey = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(MasterKey)));
            }
        }

        private string _tokenKey1;
        /// <summary>
        /// SubmitPackId replaces a value whose length is neither 0 nor 32 before sending. TokenKey2
        /// below is handled the same way.
        /// </summary>
        public string TokenKey1
        {
            get { return _tokenKey1; }
            set
            {
                if (string.Equals(_tokenKey1, value, StringComparison.Ordinal))
                {
                    return;
                }
                _tokenKey1 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TokenKey1)));
            }
        }

        private string _tokenKey2;
        public string TokenKey2
        {
            get { return _tokenKey2; }
            set
            {
                if (string.Equals(_tokenKey2, value, StringComparison.Ordinal))
                {
                    return;
                }
                _tokenKey2 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TokenKey2)));
            }
        }

        private bool _muteBuzzerCheck;
        /// <summary>
        /// Sent together with the name in the custom data by SetConfig and ApplyName. It is read
        /// back from a response only when the API version is 14 or higher.
        /// </summary>
        public bool MuteBuzzerCheck
        {
            get { return _muteBuzzerCheck; }
            set
            {
                if (_muteBuzzerCheck == value)
                {
                    return;
                }
                _muteBuzzerCheck = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(MuteBuzzerCheck)));
            }
        }

        private int _permanentOpeningWeek;
        public int PermanentOpeningWeek
        {
            get { return _permanentOpeningWeek; }
            set
            {
                if (_permanentOpeningWeek == value)
                {
                    return;
                }
                _permanentOpeningWeek = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(PermanentOpeningWeek)));
            }
        }

        private int _permanentClosingWeek;
        public int PermanentClosingWeek
        {
            get { return _permanentClosingWeek; }
            set
            {
                if (_permanentClosingWeek == value)
                {
                    return;
                }
                _permanentClosingWeek = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(PermanentClosingWeek)));
            }
        }

        private int _temporaryReleaseWeek;
        public int TemporaryReleaseWeek
        {
            get { return _temporaryReleaseWeek; }
            set
            {
                if (_temporaryReleaseWeek == value)
                {
                    return;
                }
                _temporaryReleaseWeek = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TemporaryReleaseWeek)));
            }
        }

        private int _temporaryReleaseDelay;
        public int TemporaryReleaseDelay
        {
            get { return _temporaryReleaseDelay; }
            set
            {
                if (_temporaryReleaseDelay == value)
                {
                    return;
                }
                _temporaryReleaseDelay = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TemporaryReleaseDelay)));
            }
        }

        private string _externalReader1;
        /// <summary>
        /// Each reader slot must be empty, or match the pattern SetExternalReaders checks, before
        /// the three slots are sent.
        /// </summary>
        public string ExternalReader1
        {
            get { return _externalReader1; }
            set
            {
                if (string.Equals(_externalReader1, value, StringComparison.Ordinal))
                {
                    return;
                }
                _externalReader1 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ExternalReader1)));
            }
        }

        private string _externalReader2;
        public string ExternalReader2
        {
            get { return _externalReader2; }
            set
            {
                if (string.Equals(_externalReader2, value, StringComparison.Ordinal))
                {
                    return;
                }
                _externalReader2 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ExternalReader2)));
            }
        }

        private string _externalReader3;
        public string ExternalReader3
        {
            get { return _externalReader3; }
            set
            {
                if (string.Equals(_externalReader3, value, StringComparison.Ordinal))
                {
                    return;
                }
                _externalReader3 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ExternalReader3)));
            }
        }

        private DeviceEntity _selectedOnlineRfnm;
        /// <summary>
        /// The RFNM chosen in the picker. Clear resets it, and SubmitSelectRFNM shows a message
        /// instead of sending anything while it is null.
        /// </summary>
        public DeviceEntity SelectedOnlineRfnm
        {
            get { return _selectedOnlineRfnm; }
            set
            {
                if (Equals(_selectedOnlineRfnm, value))
                {
                    return;
                }
                _selectedOnlineRfnm = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedOnlineRfnm)));
            }
        }

        private string _sequence;
        /// <summary>
        /// Passed to the history request as typed text. It is not parsed anywhere in this class.
        /// </summary>
        public string Sequence
        {
            get { return _sequence; }
            set
            {
                if (string.Equals(_sequence, value, StringComparison.Ordinal))
                {
                    return;
                }
                _sequence = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Sequence)));
            }
        }

        private DateTime? _from;

        /// <summary>
        /// Nullable.Equals treats two nulls, or two equal dates, as equal, so setting the same
        /// value raises no notification.
        /// </summary>
        public DateTime? From
        {
            get { return _from; }
            set
            {
                if (Nullable.Equals(From, value))
                {
                    return;
                }
                _from = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(From)));
            }
        }

        private DateTime? _to;
        public DateTime? To
        {
            get { return _to; }
            set
            {
                if (Nullable.Equals(To, value))
                {
                    return;
                }
                _to = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(To)));
            }
        }

        private string _count;
        /// <summary>
        /// The history page size as text. The constructor sets it to "15", and GetEvents forwards
        /// it without parsing.
        /// </summary>
        public string Count
        {
            get { return _count; }
            set
            {
                if (string.Equals(_count, value, StringComparison.Ordinal))
                {
                    return;
                }
                _count = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Count)));
            }
        }

        /// <summary>
        /// The hint in the tag filter box shows only while the filter text is null or empty.
        /// </summary>
        public Visibility PlaceholderVisibility
        {
            get
            {
                if (string.IsNullOrEmpty(TagId))
                {
                    return Visibility.Visible;
                }
                return Visibility.Hidden;
            }
        }

        /// <summary>
        /// Counts this device's events on each read. EventList_Update announces only Events, so
        /// this property is re-read only when a full refresh is announced.
        /// </summary>
        public Visibility EmptyEventsMessageVisibility
        {
            get
            {
                if (EventsManager.Instance.AllEvents.Count(x => x.Device == _device.Id) != 0)
                {
                    return Visibility.Hidden;
                }
                return Visibility.Visible;
            }
        }

        private Visibility _emptyEventsHistoryMessageVisibility;
        /// <summary>
        /// Set by the constructor and by DisplayEventsHistory. It is visible until a non-null
        /// history result arrives.
        /// </summary>
        public Visibility EmptyEventsHistoryMessageVisibility
        {
            get { return _emptyEventsHistoryMessageVisibility; }
            set
            {
                if (_emptyEventsHistoryMessageVisibility == value)
                {
                    return;
                }
                _emptyEventsHistoryMessageVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(EmptyEventsHistoryMessageVisibility)));
            }
        }

        public Visibility EmptyTagPermissionMessageVisibility
        {
            get
            {
                // The empty message shows only once loading has finished with no tags. The
                // LoadingVisibility setter notifies this property.
                if (LoadingVisibility != Visibility.Hidden || _listOfTagPermissions.Any())
                {
                    return Visibility.Hidden;
                }
                return Visibility.Visible;
            }
        }

        private Visibility _loadingVisibility;
        /// <summary>
        /// Visible from construction, and again from each RefreshDevice that loads tags, until
        /// GetCurrentTags receives a non-null list.
        /// </summary>
        public Visibility LoadingVisibility
        {
            get { return _loadingVisibility; }
            set
            {
                if (_loadingVisibility == value)
                {
                    return;
                }
                _loadingVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(EmptyTagPermissionMessageVisibility)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(LoadingVisibility)));
            }
        }

        /// <summary>
        /// Milliseconds the signal animation keeps running after a test response.
        /// </summary>
        private readonly int _signalLoadingTime = 2000;

        /// <summary>
        /// PingTestVisibility, RadioTestVisibility and BLETestVisibility each show their test
        /// button exactly when the matching Can property is true.
        /// </summary>
        public Visibility PingTestVisibility
        {
            get
            {
                if (!CanTestPing)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility RadioTestVisibility
        {
            get
            {
                if (!CanTestRadio)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility BLETestVisibility
        {
            get
            {
                if (!CanTestBLEQuality)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        public bool CanTestBLEQuality
        {
            get
            {
                // Same condition as BLEVisibility; keep both in step.
                return _device.IsOnline && _device.IsCoupled && (_device.Data.IsCylinderV2 || _device.Data.IsGuard || _device.Data.IsLoq);
            }
        }

        public bool CanTestRadio
        {
            get
            {
                // Radio test applies to online devices that are coupled or mains-powered. It
                // excludes the BLE family (cylinder V2, Guard, Loq), RFNMs and ACMs.
                return _device.IsOnline && ((_device.IsCoupled || _device.ProductPower == DeviceEntity.PowerType.MAINS) && !_device.Data.IsCylinderV2 && !_device.Data.IsGuard && !_device.Data.IsLoq && !_device.Data.IsRfnm && !_device.Data.IsAcm);
            }
        }

        public bool CanTestPing
        {
            get
            {
                // Ping applies only to online ACMs.
                return _device.IsOnline && _device.Data.IsAcm;
            }
        }

        /// <summary>
        /// Picks the BLE icon from the quality text. Any value not listed, including null, gives
        /// the zero-bars icon.
        /// </summary>
        public DrawingBrush BLEQualityIcon
        {
            get
            {
                switch (_device.Data.Details.BLEQuality)
                {
                    case "high":
                        return Icons.BLEHigh;
                    case "medium":
                        return Icons.BLEMedium;
                    case "low":
                        return Icons.BLELow;
                    case "disconnected":
                        return Icons.BLEDisconnected;
                    default:
                        return Icons.Signal0Bars;
                }
            }
        }

        /// <summary>
        /// High, medium and low show the localized level with the percentage and a % sign, for
        /// example "High - 80%". Disconnected shows no percentage, and any other quality gives an
        /// empty tooltip.
        /// </summary>
        public string ToolTipBLEQuality
        {
            get
            {
                switch (_device.Data.Details.BLEQuality)
                {
                    case "high":
                        return string.Format("{0} - {1}%", Properties.Resources.High, _device.Data.Details.BLEQualityPercentage);
                    case "medium":
                        return string.Format("{0} - {1}%", Properties.Resources.Medium, _device.Data.Details.BLEQualityPercentage);
                    case "low":
                        return string.Format("{0} - {1}%", Properties.Resources.Low, _device.Data.Details.BLEQualityPercentage);
                    case "disconnected":
                        return string.Format("{0}", Properties.Resources.Disconnected);
                    default:
                        return string.Empty;
                }
            }
        }

        /// <summary>
        /// The animation helpers and each timer tick announce this property, so while a test runs
        /// the view cycles through the bar icons.
        /// </summary>
        public DrawingBrush TestIcon
        {
            get
            {
                // Priority is the running animation, then BLE quality, then radio, then ping.
                // Returns null when no test applies.
                if (_isTestLoading)
                {
                    return SignalLoadingIcon;
                }

                if (CanTestBLEQuality)
                {
                    return BLEQualityIcon;
                }

                if (CanTestRadio)
                {
                    return Icons.Signal4Bars;
                }

                if (CanTestPing)
                {
                    return Icons.PingTest;
                }

                return null;
            }
        }

        /// <summary>
        /// Index values outside 0 to 4 give no icon. The modulo in the tick handler keeps the index
        /// inside that range.
        /// </summary>
        public DrawingBrush SignalLoadingIcon
        {
            get
            {
                switch (_signalTestAnimationIndex)
                {
                    case 0:
                        return Icons.Signal0Bars;
                    case 1:
                        return Icons.Signal1Bars;
                    case 2:
                        return Icons.Signal2Bars;
                    case 3:
                        return Icons.Signal3Bars;
                    case 4:
                        return Icons.Signal4Bars;
                    default:
                        return null;
                }
            }
        }

        public Visibility BLEVisibility
        {
            get
            {
                return _device.IsOnline && _device.IsCoupled && (_device.Data.IsCylinderV2 || _device.Data.IsGuard || _device.Data.IsLoq) ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// The device id, taken from the entity. Commands that address the device through Id send
        /// this value.
        /// </summary>
        public string Id
        {
            get { return _device.Id; }
        }

        private string _name;
        /// <summary>
        /// The editable device name. Each custom-data response overwrites it, CancelName restores
        /// it from the entity, and SetConfig and ApplyName send it as TpsName.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set
            {
                if (string.Equals(_name, value, StringComparison.Ordinal))
                {
                    return;
                }
                _name = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Name)));
            }
        }

        public string ParentId
        {
            get { return _device.ParentId; }
        }

        /// <summary>
        /// ACMV2 uses the ACM icon, and any type without a case gives null.
        /// </summary>
        public DrawingBrush DeviceIcon
        {
            get
            {
                switch (_device.Type)
                {
                    case DeviceEntity.Devicetype.RFNM:
                        return Icons.Rfnm;
                    case DeviceEntity.Devicetype.ACM:
                        return Icons.Acm;
                    case DeviceEntity.Devicetype.CYLINDER:
                        return Icons.Cylinder;
                    case DeviceEntity.Devicetype.GUARDIAN:
                        return Icons.Guardian;
                    case DeviceEntity.Devicetype.PROV2:
                        return Icons.CylinderV2;
                    case DeviceEntity.Devicetype.GUARD:
                        return Icons.Guard;
                    case DeviceEntity.Devicetype.LOQ:
                        return Icons.Loq;
                    case DeviceEntity.Devicetype.ACMV2:
                        return Icons.Acm;
                    default:
                        return null;
                }
            }
        }

        public DrawingBrush DeviceOnlineOffline
        {
            get
            {
                return _device.IsOnline ? Icons.Online : Icons.Offline;
            }
        }

        public string TooltipOnlineOffline
        {
            get
            {
                return _device.IsOnline ? Properties.Resources.Online : Properties.Resources.Offline;
            }
        }

        /// <summary>
        /// New, synced and missing each get their own brush. The four transition states share
        /// Orange_FF6900, and any other status, including null, gets Primary.
        /// </summary>
        public SolidColorBrush StatusColor
        {
            get
            {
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
                    case "missing":
                        return MyColors.Third;
                    default:
                        return MyColors.Primary;
                }
            }
        }

        /// <summary>
        /// The icon follows the battery level text; GetBatteryIconFromName shows any unlisted level
        /// as full.
        /// </summary>
        public DrawingBrush BatteryState
        {
            get { return GetBatteryIconFromName(_device.Data.BatteryLevel); }
        }

        /// <summary>
        /// The battery icon shows only for battery-powered devices.
        /// </summary>
        public Visibility BatteryVisibility
        {
            get
            {
                return _device.ProductPower == DeviceEntity.PowerType.BATTERY ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public Visibility MuteBuzzerVisibility
        {
            get
            {
                // Hidden for cylinder and cylinder V2, and for API versions below 14.
                if (_device.Data.IsCylinder || _device.Data.IsCylinderV2 || _apiVersion < 14)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Compares the entity's FirmwareVersion with the pack id minimum. This is not the parsed
        /// text that OSSVisibility uses.
        /// </summary>
        public Visibility PackIdVisibility
        {
            get
            {
                // Pack id needs firmware 3.7 or later and API version 14 or later.
                if (_device.FirmwareVersion >= DeviceEntity.DevicePackidMinVersion && _apiVersion >= 14)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        /// <summary>
        /// A coupled device offers uncoupling; otherwise the label depends on whether the status is
        /// "new".
        /// </summary>
        public string CoupleUncoupleText
        {
            get
            {
                if (IsCoupled)
                {
                    return Properties.Resources.UnCouple;
                }

                // A device that is neither coupled nor new shows the unreachable label rather than
                // couple.
                return (_device.Status == "new") ? Properties.Resources.Couple : Properties.Resources.Unreachable;
            }
        }

        /// <summary>
        /// The localized status label. A status not listed here gives an empty string.
        /// </summary>
        public string StatusName
        {
            get
            {
                switch (_device.Status)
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

        public bool IsCoupled
        {
            get { return _device.IsCoupled; }
        }

        //Cylinder commands
        private bool _accessModeCheck;
        /// <summary>
        /// Normal, OpenPermanently and ClosePermanently reset this to false right after sending
        /// their order.
        /// </summary>
        public bool AccessModeCheck
        {
            get { return _accessModeCheck; }
            set
            {
                if (_accessModeCheck == value)
                {
                    return;
                }
                _accessModeCheck = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(AccessModeCheck)));
            }
        }

        public string NumberOfTags
        {
            get
            {
                // Example: 1 gives "1 Tag"; 0 and 2 give "0 Tags" and "2 Tags".
                return string.Format("{0} {1}", _listOfTagPermissions.Count(), _listOfTagPermissions.Count() == 1 ? "Tag" : "Tags");
            }
        }

        /// <summary>
        /// The tag count is hidden when no tags are loaded, including while loading, because
        /// RefreshDevice empties the list then.
        /// </summary>
        public Visibility NumberOfTagsVisibility
        {
            get
            {
                return _listOfTagPermissions.Count() > 0 ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private bool _isReadonly;
        /// <summary>
        /// Bound to the name box. It is false only between ModifyName and ApplyName or CancelName.
        /// </summary>
        public bool IsReadonly
        {
            get { return _isReadonly; }
            set
            {
                if (_isReadonly == value)
                {
                    return;
                }
                _isReadonly = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsReadonly)));
            }
        }

        private Visibility _modifyNameVisibility;
        public Visibility ModifyNameVisibility
        {
            get { return _modifyNameVisibility; }
            set
            {
                if (_modifyNameVisibility == value)
                {
                    return;
                }
                _modifyNameVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyNameVisibility)));
            }
        }

        private Visibility _applyNameVisibility;
        public Visibility ApplyNameVisibility
        {
            get { return _applyNameVisibility; }
            set
            {
                if (_applyNameVisibility == value)
                {
                    return;
                }
                _applyNameVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ApplyNameVisibility)));
            }
        }

        private Visibility _cancelNameVisibility;
        public Visibility CancelNameVisibility
        {
            get { return _cancelNameVisibility; }
            set
            {
                if (_cancelNameVisibility == value)
                {
                    return;
                }
                _cancelNameVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(CancelNameVisibility)));
            }
        }

        private string _nameForeground;
        /// <summary>
        /// Brush names held as text. Outside editing the pair is LightGray on Transparent;
        /// ModifyName sets the editing pair.
        /// </summary>
        public string NameForeground
        {
            get { return _nameForeground; }
            set
            {
                if (string.Equals(_nameForeground, value, StringComparison.Ordinal))
                {
                    return;
                }
                _nameForeground = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(NameForeground)));
            }
        }

        private string _nameBackground;
        public string NameBackground
        {
            get { return _nameBackground; }
            set
            {
                if (string.Equals(_nameBackground, value, StringComparison.Ordinal))
                {
                    return;
                }
                _nameBackground = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(NameBackground)));
            }
        }

        //Network
        public Visibility StaticVisibility
        {
            get
            {
                // Hidden, not Collapsed, so the static fields keep their space in the layout while
                // DHCP is used.
                return _deviceNetwork.WantedDisableDHCP ? Visibility.Visible : Visibility.Hidden;
            }
        }

        public string DeviceIp
        {
            // The setter writes straight into _deviceNetwork, so Submit sends the typed value.
            // Netmask and Gateway below work the same way.
            get { return _deviceNetwork.WantedNetworkIp; }
            set
            {
                if (string.Equals(DeviceIp, value, StringComparison.Ordinal))
                {
                    return;
                }
                _deviceNetwork.WantedNetworkIp = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(DeviceIp)));
            }
        }

        public string Netmask
        {
            get { return _deviceNetwork.WantedNetworkSubmask; }
            set
            {
                if (string.Equals(Netmask, value, StringComparison.Ordinal))
                {
                    return;
                }

                _deviceNetwork.WantedNetworkSubmask = value;

                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Netmask)));
            }
        }

        public string Gateway
        {
            get { return _deviceNetwork.WantedNetworkGateway; }
            set
            {
                if (string.Equals(Gateway, value, StringComparison.Ordinal))
                {
                    return;
                }

                _deviceNetwork.WantedNetworkGateway = value;

                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Gateway)));
            }
        }

        /// <summary>
        /// When the value changes, StaticVisibility is announced as well, so the static address
        /// fields appear or hide with the choice.
        /// </summary>
        public bool Static_Check
        {
            get { return _deviceNetwork.WantedDisableDHCP; }
            set
            {
                if (Static_Check == value)
                {
                    return;
                }
                _deviceNetwork.WantedDisableDHCP = value;
                this.NotifyOfPropertyChange("StaticVisibility");
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Static_Check)));
            }
        }

        public bool DHCPClient_Check
        {
            get { return !_deviceNetwork.WantedDisableDHCP; }
            set
            {
                // DHCPClient_Check is the inverse of Static_Check over one flag. Both notify
                // StaticVisibility.
                _deviceNetwork.WantedDisableDHCP = !value;
                this.NotifyOfPropertyChange("StaticVisibility");
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(DHCPClient_Check)));
            }
        }

        //Multi-users
        private Visibility _multiUserVisibility;
        /// <summary>
        /// Set once in the constructor from the device type. Nothing else in this class changes it.
        /// </summary>
        public Visibility MultiUserVisibility
        {
            get { return _multiUserVisibility; }
            set
            {
                if (_multiUserVisibility == value)
                {
                    return;
                }
                _multiUserVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(MultiUserVisibility)));
            }
        }

        private int _startSector;
        /// <summary>
        /// A multi-user field. GetCurrentMultiUserConfig fills it, SubmitMultiUserConfig sends it,
        /// and a successful delete sets it to zero; the next three fields follow the same path.
        /// </summary>
        public int StartSector
        {
            get { return _startSector; }
            set
            {
                if (_startSector == value)
                {
                    return;
                }
                _startSector = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(StartSector)));
            }
        }

        private int _weekScheduleMultiUser;
        public int WeekScheduleMultiUser
        {
            get { return _weekScheduleMultiUser; }
            set
            {
                if (_weekScheduleMultiUser == value)
                {
                    return;
                }
                _weekScheduleMultiUser = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WeekScheduleMultiUser)));
            }
        }

        private int _timeoutReopening;
        public int TimeoutReopening
        {
            get { return _timeoutReopening; }
            set
            {
                if (_timeoutReopening == value)
                {
                    return;
                }
                _timeoutReopening = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(TimeoutReopening)));
            }
        }

        private int _blinkingTime;
        public int BlinkingTime
        {
            get { return _blinkingTime; }
            set
            {
                if (_blinkingTime == value)
                {
                    return;
                }
                _blinkingTime = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(BlinkingTime)));
            }
        }

        //I/O
        public Visibility IOConfigVisibility
        {
            // Uses the same type test as the constructor's choice lists, so the I/O panel shows
            // only for the types where those lists exist.
            get
            {
                return _device.Type == DeviceEntity.Devicetype.ACM || _device.Type == DeviceEntity.Devicetype.ACMV2 ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private ObservableCollection<string> _functionsMainInput;
        /// <summary>
        /// The private setter is used only by the constructor, so these lists are filled once and
        /// never replaced. The other three choice lists below are the same.
        /// </summary>
        public ObservableCollection<string> FunctionsMainInput
        {
            get { return _functionsMainInput; }
            private set
            {
                if (Equals(FunctionsMainInput, value))
                {
                    return;
                }
                _functionsMainInput = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(FunctionsMainInput)));
            }
        }

        private ObservableCollection<string> _functionsMainOutput;
        public ObservableCollection<string> FunctionsMainOutput
        {
            get { return _functionsMainOutput; }
            private set
            {
                if (Equals(FunctionsMainOutput, value))
                {
                    return;
                }
                _functionsMainOutput = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(FunctionsMainOutput)));
            }
        }

        private ObservableCollection<string> _modes;
        public ObservableCollection<string> Modes
        {
            get { return _modes; }
            private set
            {
                if (Equals(Modes, value))
                {
                    return;
                }
                _modes = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Modes)));
            }
        }

        private ObservableCollection<string> _dependOnInput;
        public ObservableCollection<string> DependOnInput
        {
            get { return _dependOnInput; }
            private set
            {
                if (Equals(DependOnInput, value))
                {
                    return;
                }
                _dependOnInput = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(DependOnInput)));
            }
        }

        private ICommand _windowUnloadedCommand;
        public ICommand WindowUnloadedCommand
        {
            get { return _windowUnloadedCommand; }
            private set
            {
                if (Equals(_windowUnloadedCommand, value))
                {
                    return;
                }
                _windowUnloadedCommand = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowUnloadedCommand)));
            }
        }

        /// <summary>
        /// Bound through WindowUnloadedCommand, so the view triggers it when the window unloads.
        /// </summary>
        private void OnWindowUnloaded()
        {
            // Unsubscribes from the singleton's event. Otherwise EventsManager keeps this view
            // model reachable and keeps notifying it after the window is gone. Close does the
            // same.
            EventsManager.Instance.AllEventListUpdate -= EventList_Update;
        }

        /// <summary>
        /// Callback for GetMultiUser. Each setter notifies on its own, and the empty-name
        /// notification after them then refreshes every binding.
        /// </summary>
        private void GetCurrentMultiUserConfig(MultiUserConfig config)
        {
            if (config != null)
            {
                StartSector = config.ClassicStartSector;
                WeekScheduleMultiUser = config.WeekSchedule;
                TimeoutReopening = config.TimeoutReopening;
                BlinkingTime = config.BlinkingTime;
                this.NotifyOfPropertyChange("");
            }
            else
            {
                // A missing config reads as all zeros.
                StartSector = 0;
                WeekScheduleMultiUser = 0;
                TimeoutReopening = 0;
                BlinkingTime = 0;
                this.NotifyOfPropertyChange("");
            }
        }

        /// <summary>
        /// Callback for GetAllOSSDoors from both the constructor and RefreshDevice. It rebuilds the
        /// list each time, and SelectedOSSDoor keeps its old text when no door matches the device's
        /// OSS config.
        /// </summary>
        private void BuildOSSDoorList(IEnumerable<OSSDoor> doorsList)
        {
            // Cleared first so that a refresh does not list every door twice.
            _OSSDoors.Clear();
            // The blank first entry is added even when the request returns null, so the list
            // always offers a choice with no door.
            _OSSDoors.Add("");
            if (doorsList != null)
            {
                foreach (OSSDoor door in doorsList)
                {
                    // SetConfig parses the "SiteId.DoorId" prefix back out of this text with its
                    // regex, so the two formats must stay in step.
                    string current = String.Format("{0}.{1} {2}", door.SiteId, door.DoorId, door.Name);
                    // Entries are added in the order the response gives them, after the blank
                    // entry.
                    _OSSDoors.Add(current);
                    // The door whose OssId equals the device's current OSS config becomes the
                    // selection.
                    if (_device.Data.Configuration.OSSConfig == door.OssId)
                    {
                        // If several doors share the matching OssId, the last one in the response
                        // becomes the selection.
                        SelectedOSSDoor = current;
                    }
                }
            }
            // Announced by name because the list instance itself does not change.
            this.NotifyOfPropertyChange("OSSDoors");
            this.NotifyOfPropertyChange("SelectedOSSDoor");
        }

        /// <summary>
        /// Parses the bridge model's API version text again on every call.
        /// </summary>
        private int GetApiVersion()
        {
            int ApiVersionInt;
            // An unreadable API version falls back to 1, which fails every version check in this
            // class (11 and 14).
            if (int.TryParse(SoltedorBridgeModel.Instance.ApiVersion, out ApiVersionInt))
            {
                return ApiVersionInt;
            }

            return 1;
        }

        /// <summary>
        /// Callback for GetDeviceEvents. It wraps each event in an EventViewModel and replaces the
        /// whole history view.
        /// </summary>
        private void DisplayEventsHistory(IEnumerable<Event> _eventsHistory)
        {
            List<EventViewModel> events = new List<EventViewModel>();
            if (_eventsHistory != null)
            {
                // Highest event Id first.
                foreach (Event ev in _eventsHistory.OrderByDescending(num => num.Id))
                {
                    events.Add(new EventViewModel(ev));
                }
            }
            // A null result still sets an empty view, so history from an earlier query is cleared.
            EventsHistory = CollectionViewSource.GetDefaultView(events);
            // A null result shows the empty-history message. An empty non-null result hides the
            // message and shows an empty list.
            if (_eventsHistory != null)
            {
                EmptyEventsHistoryMessageVisibility = Visibility.Hidden;
            }
            else
            {
                EmptyEventsHistoryMessageVisibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Uses Caliburn.Micro's expression overload, which takes the property name from the
        /// lambda.
        /// </summary>
        public void OnTagIdChanged()
        {
            NotifyOfPropertyChange(() => TagPermissions);
        }


        /// <summary>
        /// Sends the four multi-user values for this device. AfterSetMultiUserConfig only shows the
        /// outcome, and the fields are not reloaded afterwards.
        /// </summary>
        public void SubmitMultiUserConfig()
        {
            MultiUserConfig mulconf = new MultiUserConfig()
            {
                Id = Id,
                ClassicStartSector = StartSector,
                WeekSchedule = WeekScheduleMultiUser,
                TimeoutReopening = TimeoutReopening,
                BlinkingTime = BlinkingTime
            };

            GarmeBexHelper.SetMultiUser(Id, mulconf, AfterSetMultiUserConfig);
        }

        /// <summary>
        /// A null result, a failure and a success each end in their own message box, and nothing
        /// else changes.
        /// </summary>
        private void AfterSetMultiUserConfig(Result result)
        {
            if (result == null)
            {
                MessageBox.Show(Properties.Resources.Error);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(result.ErrorReason);
                return;
            }

            MessageBox.Show(Properties.Resources.Success);
        }

        /// <summary>
        /// Asks the bridge to delete this device's multi-user settings. AfterDeleteMultiUserConfig
        /// zeroes the fields, but only on success.
        /// </summary>
        public void DeleteMultiUserConfig()
        {
            GarmeBexHelper.DeleteMultiUser(Id, AfterDeleteMultiUserConfig);
        }

        /// <summary>
        /// Callback for DeleteMultiUser. Its null and failure branches show a message and leave the
        /// fields as they are.
        /// </summary>
        private void AfterDeleteMultiUserConfig(Result result)
        {
            if (result == null)
            {
                MessageBox.Show(Properties.Resources.Error);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(result.ErrorReason);
                return;
            }

            MessageBox.Show(Properties.Resources.Success);

            // After a successful delete the fields are zeroed locally rather than fetched again.
            StartSector = 0;
            WeekScheduleMultiUser = 0;
            TimeoutReopening = 0;
            BlinkingTime = 0;
            this.NotifyOfPropertyChange("");
        }

        /// <summary>
        /// Checks the keys, then sends either the full pack id or the disabled form. PackIdUpdate
        /// reloads the pack id fields only when the request succeeds.
        /// </summary>
        public void SubmitPackId()
        {
            // Master key must be empty or exactly 32 characters. Any other length stops here and
            // nothing is sent, whether pack id is enabled or not.
            if (MasterKey.Length != 0 && MasterKey.Length != 32)
            {
                MessageBox.Show("MasterKey is not correct");
                return;
            }

            if (EnablePackIdCheck)
            {
                // A token key of the wrong length does not stop the request the way the master key
                // does. It is replaced by the fixed value below before sending.
                if ((TokenKey1.Length != 0 && TokenKey1.Length != 32))
                {
                    TokenKey1 = "00000000000000000000000000000000";
                }
                if ((TokenKey2.Length != 0 && TokenKey2.Length != 32))
                {
                    TokenKey2 = "00000000000000000000000000000000";
                }
                // Booleans travel as the strings "true" and "false".
                GarmeBexHelper.SetPackId(_device.Id, new PackId()
                {
                    EnablePackId = "true",
                    ContactLessId = ContactLessId,
                    ZoneId = ZoneId,
                    WhiteList = WhiteListCheck ? "true" : "false",
                    MasterKey = MasterKey,
                    TokenKey1 = TokenKey1,
                    TokenKey2 = TokenKey2,
                }, PackIdUpdate);
            }
            else
            {
                // Disabling sends "false" with every other field empty; the values in the form are
                // not sent.
                GarmeBexHelper.SetPackId(_device.Id, new PackId()
                {
                    EnablePackId = "false",
                    ContactLessId = string.Empty,
                    ZoneId = string.Empty,
                    WhiteList = string.Empty,
                    MasterKey = string.Empty,
                    TokenKey1 = string.Empty,
                    TokenKey2 = string.Empty
                }, PackIdUpdate);
            }
        }

        /// <summary>
        /// Sends the edited configuration together with the OSS pair parsed from the chosen door.
        /// When that pair already belongs to another device, the user must confirm first.
        /// </summary>
        public void SetConfig()
        {
            // Takes the first "digits.digits" pair from the selected entry, which BuildOSSDoorList
            // formats as "SiteId.DoorId Name". Example: "12.3 Main hall" gives "12.3". An entry
            // with no such pair gives an empty Value.
            Regex regex = new Regex("[0-9]{1,}\\.[0-9]{1,}");
            // Only the first match counts, so text after the pair is ignored even when it holds
            // digits and a dot. For example, "12.3 Room 4.5" still gives "12.3".
            Match resMatch = regex.Match(SelectedOSSDoor);
            // If another device already carries this OSS config, the user must confirm. Answering
            // No returns before anything is sent.
            if (DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == resMatch.Value).Count() > 0 &&
                    resMatch.Value != null &&
                    DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == resMatch.Value).FirstOrDefault().Id != Id)
            {
                // Only the first device found with the matching OSS config is compared with this
                // one, and it is the one named in the question.
                if (MessageBox.Show(string.Format(Properties.Resources.QuestionOSSConfiguration, DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == resMatch.Value).First().Id), Properties.Resources.OSSConfig, MessageBoxButton.YesNo) == MessageBoxResult.No)
                {
                    return;
                }
            }
            // Sends exactly these six fields. ConfigUpdate receives the result and, on success,
            // reloads the screen without fetching tags.
            GarmeBexHelper.SetDeviceConfiguration(_device.Id, new DeviceConfiguration()
            {
                OpenDelay = OpenDelay,
                PermanentOpeningWeek = PermanentOpeningWeek,
                PermanentClosingWeek = PermanentClosingWeek,
                TemporaryReleaseDelay = TemporaryReleaseDelay,
                TemporaryReleaseWeek = TemporaryReleaseWeek,
                OSSConfig = resMatch.Value
            }, ConfigUpdate);

            // Mute buzzer and name are sent only to devices other than cylinder and cylinder V2,
            // the types for which MuteBuzzerVisibility can show the option. Both requests report
            // to ConfigUpdate, so each success triggers its own screen refresh.
            if (!_device.Data.IsCylinder && !_device.Data.IsCylinderV2)
            {
                GarmeBexHelper.SetDeviceCustomData(_device.Id, new DeviceCustomData("")
                {
                    MuteBuzzer = MuteBuzzerCheck,
                    TpsName = Name
                }, ConfigUpdate);
            }
        }

        /// <summary>
        /// Maps the battery level text to a brush. It is used by BatteryState.
        /// </summary>
        private DrawingBrush GetBatteryIconFromName(string name)
        {
            switch (name)
            {
                case "medium":
                    {
                        return Icons.MediumBattery_reverse;
                    }
                case "low":
                    {
                        return Icons.LowBattery_reverse;
                    }
                case "dead":
                    {
                        return Icons.NoBattery_reverse;
                    }
                default:
                    {
                        // Any other level, including null, shows a full battery.
                        return Icons.HighBattery_reverse;
                    }
            }

        }

        /// <summary>
        /// Opens the tag dialog with a suggested next local id. With Ctrl held it instead offers to
        /// forget every tag. Either path refreshes the device when something was done.
        /// </summary>
        public void AddTag()
        {
            // Ignored while tags load; RefreshDevice empties the list during loading, so a next id
            // computed now would start from 0.
            if (LoadingVisibility == Visibility.Visible)
            {
                return;
            }
            // Holding either Ctrl key turns this button into a forced removal of every tag on the
            // device, behind a confirmation dialog. The normal add dialog is not shown in that
            // case.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                ConfirmationBoxViewModel confirmModal = new ConfirmationBoxViewModel()
                {
                    MainTitle = Properties.Resources.TitleForgetTags,
                    DisplayName = string.Format(Properties.Resources.ForgetForceTags),
                    SubTitle = Properties.Resources.Dangerous,
                    MainText = Properties.Resources.MsgForgetForceAllTags,
                    ConfirmationText = Properties.Resources.TitleForgetAll,
                    ConfirmationMsg = Properties.Resources.ConfirmationForgetForceAllTags
                };

                // NavManager shows the confirmation modally and returns its result.
                bool? result = NavManager.Instance.ShowDialog(confirmModal);

                // Only an explicit true from the dialog goes ahead; false or null cancels.
                if (result.HasValue && (bool)result)
                {
                    Logger.Info("Device's tags: forget all FORCE order");
                    // ForgetTags is given no callback, and the refresh below is started straight
                    // after it without waiting for a result.
                    GarmeBexHelper.ForgetTags(_device.Id);
                    RefreshDevice();
                }
                return;
            }
            // Next local tag id is one above the highest id under 4990. Ids of 4990 and above are
            // left out of this count. Example: ids 3, 7 and 4995 give 8; with no id under 4990 the
            // result is 0.
            int nextLocalId = _listOfTagPermissions.Any(x => x.Id < 4990) ? _listOfTagPermissions.Where(x => x.Id < 4990).Max(x => x.Id) + 1 : 0;
            // The dialog receives the device id and the suggested id. A true result means it saved
            // a tag.
            bool? r = NavManager.Instance.ShowDialog(new TagPanelViewModel(_device.Id, nextLocalId));
            if (r == true)
            {
                // Selection is cleared because the refresh replaces the whole tag list.
                SelectedTagPermission = null;
                RefreshDevice();
            }
        }

        /// <summary>
        /// Coupling is offered only for a device in the "new" state.
        /// </summary>
        public bool CanCouple
        {
            get
            {
                return State == "new";
            }
        }

        /// <summary>
        /// Asks for confirmation, then sends the couple order. No callback is passed, so this
        /// screen neither refreshes nor reports a result.
        /// </summary>
        public void Couple()
        {
            if (MessageBox.Show(string.Format(Properties.Resources.QuestionCoupleUncouple, Properties.Resources.TitleCouple, Id), Properties.Resources.CouplingDecoupling, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
            {
                Logger.Info(string.Format("Device [{0}]: couple order.", _device.Id));
                GarmeBexHelper.CoupleDevice(_device.Id);
            }
        }

        /// <summary>
        /// Offered for a synced device, and for any device that is offline.
        /// </summary>
        public bool CanUncouple
        {
            // Uncoupling is also allowed for any offline device, whatever its state.
            get { return State == "synced" || _device.IsOnline == false; }
        }

        /// <summary>
        /// Asks for confirmation, then sends the uncouple order, again with no callback.
        /// </summary>
        public void Uncouple()
        {
            if (MessageBox.Show(string.Format(Properties.Resources.QuestionCoupleUncouple, Properties.Resources.TitleUncouple, Id), Properties.Resources.CouplingDecoupling, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
            {
                Logger.Info(string.Format("Device [{0}]: uncouple order.", _device.Id));
                GarmeBexHelper.UncoupleDevice(_device.Id);
            }
        }

        /// <summary>
        /// Callback for both the bulk and the per-device tag requests.
        /// </summary>
        private void GetCurrentTags(IEnumerable<TagPermission> list)
        {
            // On a null list the loading indicator stays visible. That keeps AddTag blocked and
            // the empty-list message hidden.
            if (list == null)
            {
                return;
            }

            // Select is deferred. Every enumeration (Count, Any, the filtered view) walks the list
            // again and builds new TagPermissionViewModel objects. Entries with a blank TagId are
            // dropped.
            _listOfTagPermissions = list.Where(x => !String.IsNullOrWhiteSpace(x.TagId)).Select(x => new TagPermissionViewModel(x));

            // Hiding the loading indicator also announces EmptyTagPermissionMessageVisibility
            // through the LoadingVisibility setter.
            LoadingVisibility = Visibility.Hidden;
            // A full refresh, so NumberOfTags, the filtered view and the other tag-dependent
            // properties are read again.
            this.NotifyOfPropertyChange("");
        }

        /// <summary>
        /// Asks before removing the selected tag's permission, then shows success, clears the
        /// selection and reloads the device and its tags.
        /// </summary>
        public void DeleteTagFromList()
        {
            if (SelectedTagPermission == null)
            {
                return;
            }

            if (MessageBox.Show(string.Format(Properties.Resources.QuestionDeleteTag, SelectedTagPermission.TagId, Id), string.Format(Properties.Resources.DeleteTag, SelectedTagPermission.TagId), MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                Logger.Info($"Device [{Id}]: remove tag [{SelectedTagPermission.Id}].");
                // The removal is given no callback, so the success message below is shown without
                // a result from this request.
                GarmeBexHelper.RemoveTagFromDevice(_device.Id, SelectedTagPermission.Permission);
                MessageBox.Show(string.Format(Properties.Resources.MsgTagDeleteSuccess, SelectedTagPermission.Id, Id), Properties.Resources.Success);
                SelectedTagPermission = null;
                RefreshDevice();
            }
        }

        /// <summary>
        /// Opens the tag dialog for the selected row. A true result clears the selection and
        /// reloads the device and its tags.
        /// </summary>
        public void ModifyTagFromList()
        {
            if (SelectedTagPermission == null)
            {
                return;
            }

            bool? retValue = NavManager.Instance.ShowDialog(new TagPanelViewModel(_device.Id, SelectedTagPermission));
            if (retValue == true)
            {
                SelectedTagPermission = null;
                RefreshDevice();
            }

        }

        /// <summary>
        /// Requests again the device state, custom data, configuration, OSS doors, readers for ACM,
        /// and pack id from API version 14. This method raises none of the one-shot flags, so the
        /// callers decide which editable fields get refilled.
        /// </summary>
        public void RefreshDevice(bool loadTags = true)
        {
            // With loadTags false, the current list and loading indicator are kept and no tag
            // request is made.
            if (loadTags)
            {
                LoadingVisibility = Visibility.Visible;
                // Emptied at once, so old rows disappear and AddTag has no ids to count while the
                // new list loads.
                _listOfTagPermissions = new List<TagPermissionViewModel>();
            }
            // The entity's RefreshDevice method, not a method of this view model, is passed as the
            // callback.
            GarmeBexHelper.RefreshDevice(_device.Id, _device.RefreshDevice);
            GarmeBexHelper.GetDeviceCustomData(_device.Id, GetDeviceCustomData);
            GarmeBexHelper.GetDeviceConfiguration(_device.Id, GetDeviceConfiguration);
            GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);

            if (_device.Type == DeviceEntity.Devicetype.ACM)
            {
                GarmeBexHelper.GetExternalReaders(_device.Id, GetExternalReadersConfiguration);
            }

            if (GetApiVersion() >= 14)
            {
                GarmeBexHelper.GetPackId(_device.Id, GetPackId);
            }

            // Tags are requested last, after the general refresh notification.
            this.NotifyOfPropertyChange("");
            if (loadTags)
            {
                GarmeBexHelper.GetPermissionByDevice(_device.Id, GetCurrentTags);
            }
        }

        /// <summary>
        /// Used after a configuration save through ConfigUpdate. It refills the configuration and
        /// reader fields, while unsaved pack id edits stay in place.
        /// </summary>
        public void RefreshDeviceScreen(bool loadTags = true)
        {
            // Raises every flag except bGetPackId. The next responses refill the configuration
            // and reader fields, while the pack id fields keep their values.
            bGetDeviceConfiguration = bGetExternalReadersConfiguration = true;
            RefreshDevice(loadTags);
        }

        /// <summary>
        /// Used after a pack id save through PackIdUpdate. It refills only the pack id fields.
        /// </summary>
        public void RefreshDevicePackId(bool loadTags = true)
        {
            // Raises the pack id flag, but not the configuration or reader flags.
            bGetPackId = true;
            RefreshDevice(loadTags);
        }

        /// <summary>
        /// Callback for GetDeviceConfiguration, used by the constructor and by RefreshDevice.
        /// </summary>
        public void GetDeviceConfiguration(DeviceConfiguration config)
        {
            // A null response returns before the flag is touched, so the next non-null response
            // still fills the fields.
            if (config == null)
            {
                return;
            }
            // Values are copied into the editable fields only on the first response after the flag
            // is raised, which happens in the constructor and in RefreshDeviceScreen. Later
            // responses, such as the one RefreshDevicePackId triggers, leave the fields as they
            // are.
            if (bGetDeviceConfiguration)
            {
                // Keeps the response so that OSSConfigText reflects the configuration that was
                // accepted.
                _config = config;
                OpenDelay = _config.OpenDelay;
                PermanentOpeningWeek = _config.PermanentOpeningWeek;
                PermanentClosingWeek = _config.PermanentClosingWeek;
                TemporaryReleaseWeek = _config.TemporaryReleaseWeek;
                TemporaryReleaseDelay = _config.TemporaryReleaseDelay;
                this.NotifyOfPropertyChange("");

                bGetDeviceConfiguration = false;
            }
        }

        public void GetPackId(PackId packid_config)
        {
            // As with the configuration callback, a null response leaves bGetPackId raised for the
            // next answer.
            if (packid_config == null)
            {
                return;
            }

            // Same one-shot pattern. Only the constructor and RefreshDevicePackId raise
            // bGetPackId, so saving the device configuration does not reload these fields.
            if (bGetPackId)
            {
                _packid_config = packid_config;
                ZoneId = _packid_config.ZoneId;
                ContactLessId = packid_config.ContactLessId;
                // Any WhiteList value other than exactly "true" reads as unchecked.
                WhiteListCheck = _packid_config.WhiteList == "true" ? true : false;
                MasterKey = _packid_config.MasterKey;
                TokenKey1 = _packid_config.TokenKey1;
                TokenKey2 = _packid_config.TokenKey2;

                this.NotifyOfPropertyChange("");

                bGetPackId = false;
            }
        }

        /// <summary>
        /// Callback for GetExternalReaders, requested only for ACM by the constructor and by
        /// RefreshDevice.
        /// </summary>
        public void GetExternalReadersConfiguration(DeviceExternalReaders config)
        {
            // Same one-shot pattern for the three reader fields, raised by the constructor and
            // RefreshDeviceScreen.
            if (bGetExternalReadersConfiguration)
            {
                ExternalReader1 = config.Reader1;
                ExternalReader2 = config.Reader2;
                ExternalReader3 = config.Reader3;

                bGetExternalReadersConfiguration = false;
            }
        }

        /// <summary>
        /// Callback for custom data from the constructor and RefreshDevice. It has no one-shot
        /// flag, so any refresh, including the one after a configuration save, replaces an unsaved
        /// name edit.
        /// </summary>
        public void GetDeviceCustomData(DeviceCustomData data)
        {
            // Name is overwritten by every custom-data response.
            Name = data.TpsName;
            if (GetApiVersion() >= 14)
            {
                // Read only from API 14 on. A missing value counts as unmuted.
                MuteBuzzerCheck = data.MuteBuzzer != null ? (bool)data.MuteBuzzer : false;
            }
        }

        /// <summary>
        /// Waking a device requires it to be online; an offline device can never be woken.
        /// </summary>
        public bool CanWakeUp
        {
            get
            {
                if (!_device.IsOnline)
                {
                    return false;
                }
                if (_device.Type == DeviceEntity.Devicetype.RFNM || _device.Type == DeviceEntity.Devicetype.ACM)
                {
                    return true;
                }
                // Once online, RFNM and ACM can be woken in any state; other types cannot while
                // coupling.
                return State != "coupling";
            }
        }

        /// <summary>
        /// Sends the wake-up order without a callback, so no result is shown.
        /// </summary>
        public void WakeUp()
        {
            Logger.Info($"Device [{Id}]: wakeup order.");
            GarmeBexHelper.WakeupDevice(Id);
        }

        /// <summary>
        /// Changing the RFNM is offered only for a synced device that is online.
        /// </summary>
        public bool CanChangeRFNM
        {
            get { return _device.IsOnline && (State == "synced"); }
        }

        /// <summary>
        /// ChangeRFNM and SetOnline both only bring up the RFNM picker. SubmitSelectRFNM later
        /// picks the order to send from the device's online state.
        /// </summary>
        public void ChangeRFNM()
        {
            CylinderVisibility = Visibility.Collapsed;
            RfnmOnlineVisibility = Visibility.Visible;
        }

        public void SetOnline()
        {
            CylinderVisibility = Visibility.Collapsed;
            RfnmOnlineVisibility = Visibility.Visible;
        }

        /// <summary>
        /// Returns to the device panel and drops the picker choice. The constructor also calls it
        /// to set the starting panel.
        /// </summary>
        public void Clear()
        {
            RfnmOnlineVisibility = Visibility.Collapsed;
            CylinderVisibility = Visibility.Visible;
            SelectedOnlineRfnm = null;
        }

        /// <summary>
        /// Sends the chosen RFNM as either a replace order or a SetOnLine order. With nothing
        /// chosen, it shows a message and sends nothing.
        /// </summary>
        public void SubmitSelectRFNM()
        {
            if (SelectedOnlineRfnm != null)
            {
                // An online device moves to the chosen RFNM through a replace order. An offline
                // one is brought online through it with SetOnLine.
                if (_device.IsOnline)
                {
                    Logger.Info($"Device [{Id}]: Change RFNM order.");
                    ReplaceRfnmDetails replaceDetails = new ReplaceRfnmDetails();
                    // The device's current parent is given as the RFNM being replaced.
                    replaceDetails.OldRfnm = _device.ParentId;
                    if (SelectedOnlineRfnm != null)
                    {

                        replaceDetails.SubstituteRfnm = SelectedOnlineRfnm.Id;
                    }
                    // Lists only this device as a child to transfer.
                    replaceDetails.ChildrenToTransfer = new string[1];
                    replaceDetails.ChildrenToTransfer[0] = _device.Id;

                    GarmeBexHelper.ReplaceRfnm(replaceDetails, ReplaceRfnmResult);
                    // The panel stays open here; ReplaceRfnmResult closes it only on success.
                    return;
                }
                Logger.Info($"Device [{Id}]: SetOnLine order.");
                // SetOnLine is given no callback, so the picker closes at once without a result.
                GarmeBexHelper.SetOnLine(new SwitchOnlineDetails
                {
                    RfnmId = SelectedOnlineRfnm.Id,
                    DeviceId = Id
                });
                Clear();
                return;
            }
            MessageBox.Show(Properties.Resources.RfnmNotSelected);
        }

        /// <summary>
        /// Callback for ReplaceRfnm. On failure the picker stays open with its selection kept, and
        /// the error reason is shown.
        /// </summary>
        public void ReplaceRfnmResult(Result result)
        {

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

        /// <summary>
        /// Asks with a warning icon before sending the offline order. No callback is passed, so no
        /// result is shown.
        /// </summary>
        public void SetOffLine()
        {
            if (MessageBox.Show(Properties.Resources.SetOffLineQuestion, "", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                Logger.Info($"Device [{Id}]: SetOffLine order.");
                GarmeBexHelper.SetOffLine(Id);
            }
        }

        /// <summary>
        /// Requests stored event history for this device. DisplayEventsHistory fills the history
        /// view from the answer.
        /// </summary>
        public void GetEvents()
        {
            // Both dates are required. Sequence and Count are passed on as typed text, without
            // checking.
            if (From != null && To != null)
            {
                Logger.Info($"Device [{Id}]: GetEvents for cylinder.");
                // Dates are cut to the day and the range is widened to whole days: From starts at
                // 00:00:00 and To ends at 23:59:59. Example: From and To both set to today cover
                // all of today.
                string from = ((DateTime)From).ToString("yyyy-MM-dd");
                string to = ((DateTime)To).ToString("yyyy-MM-dd");
                // The time parts are added to the date text. For example, the same day chosen for
                // both dates gives "00:00:00" to "23:59:59" of that day.
                GarmeBexHelper.GetDeviceEvents(Id, Sequence, $"{from} 00:00:00", $"{to} 23:59:59", Count, DisplayEventsHistory);
            }
            else
            {
                MessageBox.Show(Properties.Resources.ErrorDates);
            }
        }

        /// <summary>
        /// Reprogramming is offered in the four operating states, whether or not the device is
        /// online. DisplayResult shows the outcome.
        /// </summary>
        public bool CanReprogram
        {
            get { return State == "synced" || State == "out-of-sync" || State == "syncing" || State == "missing"; }
        }

        public void Reprogram()
        {
            if (MessageBox.Show(string.Format(Properties.Resources.QuestionReprogram, Id), Properties.Resources.FullReprogramming, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
            {
                Logger.Info($"Device [{Id}]: reprogram order.");
                GarmeBexHelper.ReprogramDevice(Id, DisplayResult);
            }
        }

        /// <summary>
        /// Unlike the access mode commands, opening also requires the device to be online.
        /// </summary>
        public bool CanOpen
        {
            get { return (State == "synced" || State == "out-of-sync" || State == "syncing" || State == "missing") && _device.IsOnline; }
        }

        /// <summary>
        /// Sends the open order without a callback, so no result is shown.
        /// </summary>
        public void Open()
        {
            Logger.Info($"Device [{Id}]: open order.");
            GarmeBexHelper.OpenDevice(Id);
        }

        public bool CanNormal
        {
            get { return State == "synced" || State == "out-of-sync" || State == "syncing" || State == "missing"; }
        }

        /// <summary>
        /// The order is sent without a callback. AccessModeCheck is cleared as soon as the request
        /// starts, not when it succeeds.
        /// </summary>
        public void Normal()
        {
            Logger.Info($"Device [{Id}]: Normal access mode order.");
            GarmeBexHelper.NormalDeviceMode(Id);
            // Cleared after each access mode order.
            AccessModeCheck = false;
        }

        public bool CanOpenPermanently
        {
            get { return State == "synced" || State == "out-of-sync" || State == "syncing" || State == "missing"; }
        }

        /// <summary>
        /// Same pattern as Normal: the order is sent without a callback, then the toggle is
        /// cleared.
        /// </summary>
        public void OpenPermanently()
        {
            Logger.Info($"Device [{Id}]: Permanently Open access mode order.");
            GarmeBexHelper.OpenDevicePermanently(Id);
            AccessModeCheck = false;
        }

        public bool CanClosePermanently
        {
            get { return State == "synced" || State == "out-of-sync" || State == "syncing" || State == "missing"; }
        }

        /// <summary>
        /// Same pattern as Normal for permanent closing.
        /// </summary>
        public void ClosePermanently()
        {
            Logger.Info($"Device [{Id}]: Permanently Closed access mode order.");
            GarmeBexHelper.CloseDevicePermanently(Id);
            AccessModeCheck = false;
        }

        /// <summary>
        /// Restart is refused only in the new and coupling states. It is not restricted by online
        /// state.
        /// </summary>
        public bool CanRestart
        {
            get { return State != "new" && State != "coupling"; }
        }

        /// <summary>
        /// Sends the restart order without a callback.
        /// </summary>
        public void Restart()
        {
            Logger.Info($"Device [{Id}]: restart order.");
            GarmeBexHelper.RestartDevice(Id);
        }

        /// <summary>
        /// Exceptions are caught here, inside the async void method, and shown as a message box.
        /// </summary>
        public async void TestBLEQuality()
        {
            try
            {
                // Starts before the request, so the icon cycles while the answer is awaited.
                StartSignalTestAnimation();

                // The BLE test is addressed to ParentId, not to this device.
                Result response = await GarmeBexHelper.BLETest(this.ParentId);

                Logger.Info($"Device [{Id}]: BLE quality test sent.");

                // The animation runs for 2000 ms after the response, whatever its outcome.
                await Task.Delay(_signalLoadingTime);

                // Stops the animation in both outcomes of the response, because it comes before
                // the success check.
                StopSignalTestAnimation();

                // The device is updated before the tooltip notification, so the tooltip reads the
                // new quality.
                SoltedorBridgeModel.Instance.UpdateDevice(Id);

                this.NotifyOfPropertyChange("ToolTipBLEQuality");
                // A failed response is reported only after the delay and the device update, not as
                // soon as it arrives.
                if (!response.Success)
                {
                    Logger.Error($"BLE quality test failed.");
                    MessageBox.Show(Properties.Resources.RequestSendingFailed);
                }

            }
            catch (Exception ex)
            {
                Logger.Error("BLE quality test failed:", ex);
                MessageBox.Show(Properties.Resources.RadioTestFailed, Properties.Resources.Error, MessageBoxButton.OK);
            }
        }

        /// <summary>
        /// Follows the same flow as TestBLEQuality, but it is addressed to this device's own id and
        /// does not update the device afterwards.
        /// </summary>
        public async void TestRadio()
        {
            try
            {
                StartSignalTestAnimation();

                Logger.Info($"Device [{Id}]: radio test sent.");
                // The log line comes before the request here, while the BLE test logs after its
                // request returns.
                Result response = await GarmeBexHelper.DeviceTest(Id);

                await Task.Delay(_signalLoadingTime);

                StopSignalTestAnimation();

                if (!response.Success)
                {
                    Logger.Error($"Radio test failed.");
                    MessageBox.Show(Properties.Resources.ErrorSendRequest);
                    return;
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Radio test failed:", ex);
                MessageBox.Show(Properties.Resources.ErrorRadioTest, Properties.Resources.Error, MessageBoxButton.OK);
            }
        }

        /// <summary>
        /// Runs only for an ACM; for any other type the call does nothing. Unlike the other tests,
        /// it does not use the signal animation.
        /// </summary>
        public async void PingTest()
        {
            if (_device.Data.IsAcm)
            {
                try
                {
                    // Pings the device's own network address, read from Details.
                    ResultEntity response = await GarmeBexHelper.PingTest(_device.Details.NetworkAddress);
                    // The message shows the pinged address followed by the status text from the
                    // result on a new line.
                    MessageBox.Show(Properties.Resources.PingTestOn + " " + _device.Details.NetworkAddress + "\n" + response.Status);
                    Logger.Info($"Device [{Id}]: Ping test on address [{_device.Details.NetworkAddress}] with result: {response.Status}.");
                }
                catch (Exception ex)
                {
                    Logger.Error("Ping test failed:", ex);
                    MessageBox.Show(Properties.Resources.ErrorSendRequest, Properties.Resources.Error, MessageBoxButton.OK);
                }
            }
        }

        /// <summary>
        /// The counterpart to the subscription in the constructor. Removing a handler that is not
        /// attached has no effect, so running both Close and OnWindowUnloaded removes it only once.
        /// </summary>
        public void Close()
        {
            EventsManager.Instance.AllEventListUpdate -= EventList_Update;
        }

        /// <summary>
        /// The confirmation depends on the device state. Both paths close the screen once the order
        /// is sent.
        /// </summary>
        public void Forget()
        {

            // A new device is forgotten after a simple confirmation. Any other state needs the
            // stronger dialog and sends the force flag.
            if (State == "new")
            {
                if (MessageBox.Show(string.Format(Properties.Resources.QuestionForget, Id), Properties.Resources.ForgetDevice, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                {
                    Logger.Info($"Device [{Id}]: forget order.");
                    GarmeBexHelper.ForgetDevice(Id, RefreshAfterRemoveDevice);
                    // The screen closes without waiting for the result; RefreshAfterRemoveDevice
                    // reports the outcome.
                    TryCloseAsync();
                }
            }
            else
            {
                ConfirmationBoxViewModel confirmModal = new ConfirmationBoxViewModel()
                {
                    MainTitle = Properties.Resources.TitleForgetDevice,
                    DisplayName = string.Format(Properties.Resources.ForgetForceDevice, Id),
                    SubTitle = Properties.Resources.Dangerous,
                    MainText = Properties.Resources.MsgForgetForce,
                    ConfirmationText = Properties.Resources.TitleForget,
                    ConfirmationMsg = Properties.Resources.ConfirmationForgetForce
                };

                // Only an explicit true from the dialog goes ahead; false or null cancels the
                // forced forget.
                bool? result = NavManager.Instance.ShowDialog(confirmModal);

                if (result.HasValue && (bool)result)
                {
                    Logger.Info($"Device [{Id}]: forget FORCE order.");
                    GarmeBexHelper.ForgetDevice(Id, RefreshAfterRemoveDevice, true);
                    TryCloseAsync();
                }
            }

        }

        /// <summary>
        /// Sends the wanted network settings, and DisplayResult reports the outcome.
        /// </summary>
        public void Submit()
        {
            // Marks the wanted settings as not applied before sending them.
            _deviceNetwork.WantedConfigApplied = false;

            GarmeBexHelper.SetDeviceNetworkConfiguration(this._deviceNetwork, DisplayResult);
        }

        /// <summary>
        /// The shared result handler for commands that need only a success or error message.
        /// </summary>
        public void DisplayResult(Result result)
        {
            if (result.Success)
            {
                MessageBox.Show(Properties.Resources.Success);
            }
            else
            {
                MessageBox.Show(result.ErrorReason);
            }
        }

        /// <summary>
        /// Callback for ForgetDevice. On success the bridge model's update routine runs; on failure
        /// the not-deleted message is shown.
        /// </summary>
        private void RefreshAfterRemoveDevice(Result result)
        {
            if (result.Success)
            {
                SoltedorBridgeModel.Instance.UpdateRoutine();
            }
            else
            {
                MessageBox.Show(Properties.Resources.ErrorDeviceNotDeleted);
            }
        }

        /// <summary>
        /// On success the pack id fields reload; tags are not fetched again.
        /// </summary>
        private void PackIdUpdate(Result result)
        {
            if (result.Success)
            {
                RefreshDevicePackId(false);
            }
            else
            {
                MessageBox.Show(result.ErrorReason);
            }
        }

        /// <summary>
        /// A null result is reported as a generic error. On success the screen reloads without
        /// fetching tags again.
        /// </summary>
        private void ConfigUpdate(Result result)
        {
            // A null result stops here, before any refresh.
            if (result == null)
            {
                MessageBox.Show(Properties.Resources.Error);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(result.ErrorReason);
                return;
            }

            // Passing false keeps the current tag list and loading state while configuration,
            // readers and custom data are reloaded.
            RefreshDeviceScreen(false);
        }

        /// <summary>
        /// Checks every filled slot before sending, and returns whether the request was sent.
        /// DisplayResult shows the outcome.
        /// </summary>
        public bool SetExternalReaders()
        {
            string[] readers = { ExternalReader1, ExternalReader2, ExternalReader3 };
            // Three fixed slots, at indexes 0 to 2.
            for (int i = 0; i <= 2; i++)
            {
                if (!string.IsNullOrEmpty(readers[i]))
                {
                    // Empty slots are skipped. A filled slot must be "61." or "65." followed by
                    // exactly 8 hex digits, e.g. "61.0A1B2C3D". The first bad slot shows an error
                    // and returns false with nothing sent.
                    var match = (new Regex("^(61|65)\\.[0-9a-fA-F]{8}$")).Match(readers[i]);
                    if (!match.Success)
                    {
                        MessageBox.Show(Properties.Resources.ErrorReadersInput);
                        return false;
                    }
                }
            }
            // All three values are sent together, empty ones included, in slot order.
            DeviceExternalReaders conf = new DeviceExternalReaders(ExternalReader1, ExternalReader2, ExternalReader3);
            GarmeBexHelper.SetExternalReaders(_device.Id, conf, DisplayResult);
            return true;
        }

        /// <summary>
        /// Enters name editing: the box becomes editable, apply and cancel appear, modify hides,
        /// and the editing colors apply.
        /// </summary>
        public void ModifyName()
        {
            IsReadonly = false;
            ModifyNameVisibility = Visibility.Hidden;
            ApplyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Visible;
            NameForeground = "#FF2F2F2F";
            NameBackground = "LightGray";
        }

        /// <summary>
        /// Leaves editing and sends the name and mute buzzer. The idle look is restored before the
        /// result arrives, and DisplayResult shows the outcome.
        /// </summary>
        public void ApplyName()
        {
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Hidden;
            CancelNameVisibility = Visibility.Hidden;
            DeviceCustomData conf = new DeviceCustomData("")
            {
                MuteBuzzer = MuteBuzzerCheck,
                TpsName = Name
            };
            // Mute buzzer is sent with the name, since both belong to the same custom data.
            GarmeBexHelper.SetDeviceCustomData(_device.Id, conf, DisplayResult);
            NameForeground = "LightGray";
            NameBackground = "Transparent";
        }

        /// <summary>
        /// Leaves editing without sending anything.
        /// </summary>
        public void CancelName()
        {
            IsReadonly = true;
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Hidden;
            CancelNameVisibility = Visibility.Hidden;
            // Cancel restores the name held by the device entity.
            Name = _device.Name;
            NameForeground = "LightGray";
            NameBackground = "Transparent";
        }

        public void SubmitIO()
        {
            // Sends _inputConfig as it stands, including any changes made to that object through
            // IOConfig.
            GarmeBexHelper.SetInputConfiguration(Id, _inputConfig, DisplayResult);
        }

        /// <summary>
        /// Also called from the worker thread the constructor starts for ACM and ACMV2.
        /// </summary>
        public void OnWindowLoaded()
        {
            // GetInputConfiguration receives the answer and stores it.
            GarmeBexHelper.GetInputConfiguration(Id, GetInputConfiguration);
        }

        /// <summary>
        /// Callback for GetInputConfiguration. A null response keeps the previous configuration.
        /// </summary>
        private void GetInputConfiguration(InputConfig config)
        {
            if (config != null)
            {
                _inputConfig = config;
                this.NotifyOfPropertyChange("");
            }
        }

        /// <summary>
        /// The current animation frame, from 0 to 4.
        /// </summary>
        private int _signalTestAnimationIndex = 0;
        /// <summary>
        /// True while a test runs; TestIcon then returns the animated bars in place of the test
        /// icon.
        /// </summary>
        private bool _isTestLoading = false;
        private void SignalTestAnimation_Tick(object sender, EventArgs e)
        {
            // Cycles 0, 1, 2, 3, 4, 0…, matching SignalLoadingIcon's 0 to 4 bars. At 150 ms per
            // tick one full cycle takes 750 ms.
            _signalTestAnimationIndex = (_signalTestAnimationIndex + 1) % 5;

            this.NotifyOfPropertyChange("TestIcon");
        }

        /// <summary>
        /// Announces TestIcon before the first tick, so the frame at index 0 shows at once.
        /// </summary>
        private void StartSignalTestAnimation()
        {
            _isTestLoading = true;

            this.NotifyOfPropertyChange("TestIcon");
            _cylinderRotationTimer.Start();
        }

        /// <summary>
        /// Clears the flag and announces TestIcon, so the normal test icon returns.
        /// </summary>
        private void StopSignalTestAnimation()
        {
            _isTestLoading = false;

            this.NotifyOfPropertyChange("TestIcon");
            _cylinderRotationTimer.Stop();
            // Reset after stopping so the next test starts from zero bars.
            _signalTestAnimationIndex = 0;
        }

        /// <summary>
        /// Handler for the events manager's update. Only Events is announced here, not
        /// EmptyEventsMessageVisibility.
        /// </summary>
        public void EventList_Update(object sender, AllEventsArgs e)
        {
            this.NotifyOfPropertyChange("Events");
        }
    }
}
