/*
 * Backs the detail screen for one device, with its state, configuration fields, tag permissions
 * and event history bound to WPF. Most actions start a call on _device, or on its
 * DevicePlaceholder, and then await it inside Task.Run. The result goes to DisplayResult, which
 * publishes an Error or Success event through _eventAggregator. The refresh methods await
 * _device.Refresh and then copy the reloaded configuration into the bound properties. Several
 * delay properties show device values divided by a per-type factor, and Submit rebuilds the raw
 * fields before SetConfig sends them. Each change to a history filter (Sequence, From, To, Count)
 * calls Clear, which empties the history view and asks the device for events again. Three flags
 * keep the ping, radio and BLE tests from running at the same time.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Services;
using ImportExportOSS;
using Renlavio.Soltedor.Logging;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
	public partial class CylinderViewModel : Screen
	{
        #region Attributes View		
		/// <summary>
		/// Input/output configuration held by reference: GetDeviceCustomData fills it in place from
		/// the device's custom-data bytes, and SubmitIO writes it back with ToByteArray.
		/// </summary>
		public InputConfig IOConfig { get; }
		public Visibility CylinderVisibility
		{
			get { return _cylinderVisibility; }
			set { Set(ref _cylinderVisibility, value); }
		}
		/// <summary>
		/// Shown by ChangeRFNM and hidden by ReplaceRfnmResult, always the opposite of
		/// CylinderVisibility, so the RFNM picker and the cylinder panel take turns on screen.
		/// </summary>
		public Visibility RfnmOnlineVisibility
		{
			get { return _rfnmOnlineVisibility; }
			set { Set(ref _rfnmOnlineVisibility, value); }
		}
		public Visibility OnLineSwitchVisibility { get; } = Visibility.Hidden;
		public Visibility OffLineSwitchVisibility { get; } = Visibility.Hidden;
        /// <summary>
        /// Returns the default view of whatever list _onlineRfnms holds now. ChangeRFNM replaces
        /// that list and raises a notification, so bindings read the view of the new list.
        /// </summary>
        public ICollectionView OnlineRfnms => CollectionViewSource.GetDefaultView(_onlineRfnms);
        public ICollectionView TagPermissions => CollectionViewSource.GetDefaultView(_tagPermissions);
		/// <summary>
		/// The setter raises no property notification. Unchecking stops auto-detection, and
		/// checking only stores the flag.
		/// </summary>
		public bool AutoDetectIsChecked
		{
			get { return _autoDetectIsChecked; }
			set 
			{ 
				_autoDetectIsChecked = value;
				if (!_autoDetectIsChecked)
				{
					StopAutoDetect();
				}
			}
		}
		public string DeviceName => _device.Device.Name;
		/// <summary>
		/// A device counts as online when its State is above zero. CanCouple,
		/// EnablePackIdVisibility and the refresh methods use the same test.
		/// </summary>
		public string State => _device.Device.State > 0 ? LanguagesViewModel.Instance.GetValue("CylinderDevice_OnLine") : LanguagesViewModel.Instance.GetValue("CylinderDevice_OffLine");
		public string AccessMode => _device.Device.Mode.ToString();
		public string OSSConfigText => "";
		/// <summary>
		/// Rebuilt by BuildLastActivity on every read, so it only changes on screen when a
		/// notification for it is raised.
		/// </summary>
		public string LastActivity => BuildLastActivity();
		public TagPermissionViewModel SelectedTagPermission
		{
			get { return _selectedTagPermission; }
			set { Set(ref _selectedTagPermission, value); }
		}
		public SolidColorBrush ToggleColor => _toggleColor;
		public string ToggleText => _toggleText;

		public ICollectionView Events => CollectionViewSource.GetDefaultView(_events);
		/// <summary>
		/// EventList_Update replaces this view wholesale for events that carry this device's Id.
		/// </summary>
		public ICollectionView EventsHistory
		{
			get { return _eventsHistory; }
            set { Set(ref _eventsHistory, value); }
        }

		public Event SelectedEvent
		{
			get { return _selectedEvent; }
			set { Set(ref _selectedEvent, value); }
		}
		/// <summary>
		/// The translated label and the value are joined with no separator. BodyNumber below works
		/// the same way.
		/// </summary>
		public string Version => $"{LanguagesViewModel.Instance.GetValue("CylinderDevice_Version")}{_device.Device.Version}";
		public string BodyNumber => $"{LanguagesViewModel.Instance.GetValue("CylinderDevice_Id")}{_device.Device.Id}";
        /// <summary>
        /// The setter only stores and notifies. OnTagIdChanged derives AddTagVisibility from the
        /// stored value.
        /// </summary>
        public string TagId
        {
            get => _tagId;
            set
            {
                Set(ref _tagId, value);
            }
        }		
        public Visibility AddTagVisibility => _addTagVisibility;
        public Visibility VisibleIfCoupled => _visibleIfCoupled;
        public Visibility AccessModeVisibility { get; }
        /// <summary>
        /// Worked out on each read: hidden for the four box device types and visible for every
        /// other type.
        /// </summary>
        public Visibility ConfigButtonVisibility
        {
            get {
				switch (_device.Device.TypeOfDevice)
				{
                    case DevicePlaceholder.RfnmSoltedorBox:
                    case DevicePlaceholder.EthernetSoltedorBox:
                    case DevicePlaceholder.WifiSoltedorBox:
                    case DevicePlaceholder.GSMSoltedorBox:
                        return Visibility.Hidden;
                }
                return Visibility.Visible;
            }
        }
		public Visibility NetworkVisibility { get; }
		public Visibility ExternalReadersVisibility { get; private set; } = Visibility.Hidden;
		public Visibility OSSVisibility
		{
            get { return _ossVisibility; }
            private set { Set(ref _ossVisibility, value); } 
		}

        public Visibility OSSWarningVisibility
        {
            get { return _ossWarningVisibility; }
            private set { Set(ref _ossWarningVisibility, value); } 
        }

        /// <summary>
        /// Follows the online test: a State of 0 or below hides the pack-id controls.
        /// </summary>
        public Visibility EnablePackIdVisibility
        {
            get
            {
                if (_device.Device.State <= 0)
                    return Visibility.Hidden;
                return Visibility.Visible;
            }
        }

        public string SelectedOSSDoor
		{
            get { return _door; }
            set { Set(ref _door, value); }
		}
		public List<string> OSSDoors { get; } = new List<string>();
		/// <summary>
		/// The getter converts the stored device value into display units by device type: divided
		/// by 100 for the cylinder types, by 10 for other types, and always 0 for the
		/// identification modules. The setter multiplies an entered value by the same factor, and
		/// Submit does so again before SetConfig. Example: a stored 500 reads as 5 on a cylinder and as 50 on other
		/// devices.
		/// </summary>
		public int OpenDelay
		{
            get {
				switch (_device.Device.TypeOfDevice)
				{
					case DevicePlaceholder.AceessCylinder:
					case DevicePlaceholder.AceessCylinderPin:
					case DevicePlaceholder.AceessCylinderRev1:
						return _openDelay/100;
                    // Identification modules read 0 here whatever is stored, so Submit computes 0
                    // * 10 for them and SetConfig sends an open delay of 0.
                    case DevicePlaceholder.IdentificationModuleEthernet:
                    case DevicePlaceholder.IdentificationModuleRevA:
                        return 0;
                    default:
						return _openDelay / 10;
				}
			}
            // Stores an entered value in device units. On a cylinder, entering 7 stores 700. On
            // any other type, identification modules included, it stores 70.
            set {
				switch (_device.Device.TypeOfDevice)
				{
					case DevicePlaceholder.AceessCylinder:
					case DevicePlaceholder.AceessCylinderPin:
					case DevicePlaceholder.AceessCylinderRev1:
						Set(ref _openDelay, value * 100);
						break;
					default:
						Set(ref _openDelay, value * 10);
						break;
				}
			}
		}
        public bool EnablePackIdCheck
        {
            get { return _enablePackIdCheck; }
            set { Set(ref _enablePackIdCheck, value); }
        }
        public bool WhiteListCheck
		{
            get { return _whiteListCheck; }
            set { Set(ref _whiteListCheck, value); }
		}
		public string ContactLessId
		{
            get { return _contactLessId; }
            set { Set(ref _contactLessId, value); }
		}

        public string ZoneId
        {
            get { return _zoneId; }
            set { Set(ref _zoneId, value); }
        }

		public string MasterKey
		{
            get { return _masterKey; }
            set { Set(ref _masterKey, value); }
		}

        public string TokenKey1
        {
            get { return _tokenKey1; }
            set { Set(ref _tokenKey1, value); }
        }

        public string TokenKey2
        {
            get { return _tokenKey2; }
            set { Set(ref _tokenKey2, value); }
        }

        public bool MuteBuzzerCheck
        {
            get { return _muteBuzzerCheck; }
            set { Set(ref _muteBuzzerCheck, value); }
        }

		public int PermanentOpeningWeek
		{
            get { return _permanentOpeningWeek; }
            set { Set(ref _permanentOpeningWeek, value); }
		}
		public int PermanentClosingWeek
		{
            get { return _permanentClosingWeek; }
            set { Set(ref _permanentClosingWeek, value); }
		}
		public int TemporaryReleaseWeek
		{
            get { return _temporaryReleaseWeek; }
            set { Set(ref _temporaryReleaseWeek, value); }
		}
        /// <summary>
        /// Cylinders keep this delay in tenths: a stored 35 reads as 3, and entering 3 stores 30.
        /// Every other type passes the value through unchanged.
        /// </summary>
        public int TemporaryReleaseDelay
        {
            get {
				switch (_device.Device.TypeOfDevice)
				{
					case DevicePlaceholder.AceessCylinder:
					case DevicePlaceholder.AceessCylinderPin:
					case DevicePlaceholder.AceessCylinderRev1:
						return _temporaryReleaseDelay/10;
					default:
						return _temporaryReleaseDelay;
				}
			}
            set {
				switch (_device.Device.TypeOfDevice)
				{
					case DevicePlaceholder.AceessCylinder:
					case DevicePlaceholder.AceessCylinderPin:
					case DevicePlaceholder.AceessCylinderRev1:
						Set(ref _temporaryReleaseDelay, value * 10);
						break;
					default:
						Set(ref _temporaryReleaseDelay, value);
						break;
				}
			}
        }
        public string ExternalReader1
        {
            get { return _externalReader1; }
            set { Set(ref _externalReader1, value); }
        }
        public string ExternalReader2
        {
            get { return _externalReader2; }
            set { Set(ref _externalReader2, value); }
        }
        public string ExternalReader3
        {
            get { return _externalReader3; }
            set { Set(ref _externalReader3, value); }
        }

        /// <summary>
        /// The setter always notifies. The refresh methods assign the field directly, and the
        /// change reaches the view only through their later NotifyProperties.
        /// </summary>
        public DeviceEntity SelectedOnlineRfnm
        {
            get { return _selectedOnlineRfnm; }
            set
            {
                _selectedOnlineRfnm = value;
                NotifyOfPropertyChange("SelectedOnlineRfnm");
            }
        }

        /// <summary>
        /// Each of the four history filters calls Clear after notifying, so each change reruns the
        /// event query with all four current values. Setting all four in a row sends four queries.
        /// </summary>
        public string Sequence
        {
            get { return _sequenceHistory; }
            set
            {
                _sequenceHistory = value;
                NotifyOfPropertyChange("Sequence");
                Clear();
            }
        }

        public DateTime? From
        {
            get { return _fromHistory; }
            set
            {
                _fromHistory = value;
                NotifyOfPropertyChange("From");
                Clear();
            }
        }

        public DateTime? To
        {
            get { return _toHistory; }
            set
            {
                _toHistory = value;
                NotifyOfPropertyChange("To");
                Clear();
            }
        }

        public string Count
        {
            get { return _countHistory; }
            set
            {
                _countHistory = value;
                NotifyOfPropertyChange("Count");
                Clear();
            }
        }	
        /// <summary>
        /// Fixed as Visible at construction and never reassigned here.
        /// </summary>
        public Visibility PlaceholderVisibility { get; } = Visibility.Visible;
		public Visibility EmptyEventsMessageVisibility
		{
            get { return _emptyEventsMessageVisibility; }
			private set { Set(ref _emptyEventsMessageVisibility, value); }
		}
        public Visibility EmptyEventsHistoryMessageVisibility
        {
            get { return _emptyEventsHistoryMessageVisibility; }
            set { Set(ref _emptyEventsHistoryMessageVisibility, value); }
        }
        public Visibility EmptyTagPermissionMessageVisibility
		{
            get { return _emptyTagPermissionMessageVisibility; }
		}
        public Visibility LoadingVisibility
        {
            get { return _loadingVisibility; }
            set { Set(ref _loadingVisibility, value); }
        }
        public Visibility PingTestVisibility
        {
            get { return _pingTestVisibility; }
        }

        public Visibility RadioTestVisibility
        {
            get { return _radioTestVisibility; }
        }

        public Visibility BLETestVisibility
        {
            get { return _bleTestVisibility; }
        }

        /// <summary>
        /// Disabled while a ping or BLE test runs. TestBLEQuality itself also returns early while a
        /// radio test runs.
        /// </summary>
        public bool CanTestBLEQuality
        {
            get { return !_pingTestIsStarted && !_bleTestIsStarted; }
        }

        /// <summary>
        /// Disabled while a ping or radio test runs. TestRadio itself also returns early while a
        /// BLE test runs.
        /// </summary>
        public bool CanTestRadio
        {
            get { return !_pingTestIsStarted && !_radioTestIsStarted; }
        }

        /// <summary>
        /// Only a running ping test disables this. PingTest itself returns early while a radio or
        /// BLE test runs.
        /// </summary>
        public bool CanTestPing
        {
            get { return !_pingTestIsStarted; }
        }

        public DrawingBrush BLEQualityIcon
        {
            get { return _bleQualityIcon; }
        }

        public string ToolTipBLEQuality
        {
            get { return _tooltipBLE; }
        }

        public DrawingBrush TestIcon
        {
            get { return _testIcon; }
        }
        public DrawingBrush SignalLoadingIcon
        {
            get { return _signalLoadingIcon; }
        }

        public Visibility BLEVisibility
        {
            get { return _bleVisibility; }
        }

		/// <summary>
		/// Upper-cased, so an id such as "a1b2" is shown as "A1B2".
		/// </summary>
		public string Id => _device.Device.Id.ToUpper();

        /// <summary>
        /// Set writes straight into the entity's Name field, so typing changes _device.Name at
        /// once. ApplyName then sends that name to the factory.
        /// </summary>
        public string Name
        {
            get { return _device.Name; }
            set { Set(ref _device.Name, value); NotifyProperties(); }
        }
        /// <summary>
        /// Null when the device has no parent.
        /// </summary>
        public string ParentId => _device.Parent?.Name;

        public DrawingBrush DeviceIcon
        {
            get { return _deviceIcon; }
        }

        public DrawingBrush DeviceOnlineOffline
        {
            get { return _deviceOnlineOffline; }
        }

		public string TooltipOnlineOffline => _tooltipOnOff;

        public SolidColorBrush StatusColor
        {
            get { return _statusColor; }
        }

        public DrawingBrush BatteryState
		{
            get { return _batteryState; }
		}
		public Visibility BatteryVisibility
		{
            get { return _batteryVisibility; }
		}

        /// <summary>
        /// Hidden for the two master-controller types and for room unit rev 5, and visible for all
        /// other types.
        /// </summary>
        public Visibility MuteBuzzerVisibility
        {
            get {
				switch (_device.Device.TypeOfDevice)
				{
                    case DevicePlaceholder.MaseterController2:
                    case DevicePlaceholder.MasterControllerRev2:
                    case DevicePlaceholder.RoomUnitRev5:
                        return Visibility.Hidden;
                }
                return Visibility.Visible;
            }
        }

        public Visibility PackIdVisibility { get; }

		/// <summary>
		/// The button text depends on IsCoupled, which reads the _isCoupled field.
		/// </summary>
		public string CoupleUncoupleText => IsCoupled? Translate.Caliburn("Uncouple") : Translate.Caliburn("Couple");
		public string StatusName => _deviceStatus;
        public bool IsCoupled => _isCoupled;

		/// <summary>
		/// AccessModeBuffer and AccessModeText depend on this flag, so they are notified together
		/// with it.
		/// </summary>
		public bool AccessModeCheck 
		{
            get { return _accessModeCheck; }
            set 
			{ 
				Set(ref _accessModeCheck, value); 
				NotifyOfPropertyChange(() => AccessModeBuffer); 
				NotifyOfPropertyChange(() => AccessModeText);
			}
		}
		/// <summary>
		/// Shows the number of tag permissions only when coupled, and "-" otherwise.
		/// CollectionView_CollectionChanged raises its notification.
		/// </summary>
		public string NumberOfTags => IsCoupled ? _tagPermissions.Count.ToString() : "-";
		public Visibility NumberOfTagsVisibility { get; private set; } = Visibility.Visible;
        public bool IsReadonly { get { return _isReadonly; } set { Set(ref _isReadonly, value); } }
        public Visibility ModifyNameVisibility { get; set; } = Visibility.Hidden;
        public Visibility ApplyNameVisibility { get; set; } = Visibility.Visible;
        public Visibility CancelNameVisibility { get; set; } = Visibility.Visible;
        public string NameForeground { get; set; } = "White";
        public string NameBackground { get; set; } = "Transparent";

        public Visibility StaticVisibility
        {
            get { return _staticVisibility; }
        }

        public string DeviceIp
        {
            get { return _deviceIP; }
            set { Set(ref _deviceIP, value); }
        }

        public string Netmask
        {
            get { return _netmask; }
            set { Set(ref _netmask, value); }
        }

        public string Gateway
        {
            get { return _gateway; }
            set { Set(ref _gateway, value); }
        }

        /// <summary>
        /// StaticVisibility reads _staticVisibility, which the refresh methods and ChangeRFNM
        /// assign, so this notification shows the field's current value.
        /// </summary>
        public bool Static_Check 
        {
            get { return _static_Check; }
            set 
            { 
                Set(ref _static_Check, value); 
                NotifyOfPropertyChange(() => StaticVisibility); 
            } 
        }

        public bool DHCPClient_Check
        {
            get { return _dhcpClient_Check; }
            set { Set(ref _dhcpClient_Check, value); }
        }

        public Visibility MultiUserVisibility { get; set; } = Visibility.Hidden;

        public int StartSector
        {
            get { return _startSector; }
            set { Set(ref _startSector, value); }
        }

        public int WeekScheduleMultiUser
        {
            get { return _weekScheduleMultiUser; }
            set { Set(ref _weekScheduleMultiUser, value); }
        }

        /// <summary>
        /// MasterController2 keeps this value in tenths: a stored 45 reads as 4, and entering 4
        /// stores 40. Other types pass it through unchanged.
        /// </summary>
        public int TimeoutReopening
        {
            get 
            {
                if(_device.Device.TypeOfDevice == DevicePlaceholder.MaseterController2)
                    return _timeoutReopening/10;
                return _timeoutReopening; 
            }
            set { Set(ref _timeoutReopening, _device.Device.TypeOfDevice == DevicePlaceholder.MaseterController2 ? value * 10 : value); }
        }

        /// <summary>
        /// Uses the same tenths rule as TimeoutReopening, for MasterController2 only.
        /// </summary>
        public int BlinkingTime
        {
            get
            {
				switch (_device.Device.TypeOfDevice)
				{
					case DevicePlaceholder.MaseterController2:
						return _blinkingTime/10;
                    default:
                        return _blinkingTime;
				}
            }
            set { Set(ref _blinkingTime, _device.Device.TypeOfDevice == DevicePlaceholder.MaseterController2 ? value * 10 : value); }
        }
        public Visibility IOConfigVisibility
        {
            get { return _ioconfigVisibility; }
        }

        public ObservableCollection<string> FunctionsMainInput
        {
            get
            {
                return _inputFunctions;
            }
        }

        public ObservableCollection<string> FunctionsMainOutput
        {
            get
            {
                return _outputFunctions;
            }
        }

        public ObservableCollection<string> Modes
        {
            get
            {
                return _modes;
            }
        }

        public ObservableCollection<string> DependOnInput
        {
            get
            {
                return _dependInputs;
            }
        }

        #endregion
        public ICommand WindowUnloadedCommand { get; }
        /// <summary>
        /// Reloads the factory's devices and detaches both collection-change handlers. They come
        /// off the view EventsHistory holds at unload time.
        /// </summary>
        private void OnWindowUnloaded()
        {
            _factory.ReloadDevices();
            // ICollectionView implements INotifyCollectionChanged, so this line and the next
            // remove two different handlers from the same event.
            EventsHistory.CollectionChanged -= EventsHistory_CollectionChanged;
            (EventsHistory as INotifyCollectionChanged).CollectionChanged -= CollectionView_CollectionChanged;
        }
        /// <summary>
        /// A non-empty tag id shows the add-tag button. An empty or null one hides it and also
        /// clears the factory's TagPermission.
        /// </summary>
        public void OnTagIdChanged()
        {
            #region when the tag_id changes alone :
            if (!String.IsNullOrEmpty(_tagId))
            {
                _addTagVisibility = Visibility.Visible;
            }
            else
            {
                _addTagVisibility = Visibility.Hidden;
                _factory.TagPermission = null;                
            }
            NotifyOfPropertyChange(() => AddTagVisibility);
            #endregion
        }

        /// <summary>
        /// A value of -1 in either field counts as unset. The week schedule is checked first, so
        /// when both are -1 only it is reported, and nothing is written.
        /// </summary>
        public void SubmitMultiUserConfig()
        {
            if (_weekScheduleMultiUser == -1)
			{
				_eventAggregator.PublishOnUIThreadAsync(new Error(
					new ResultEntity() { Status = GarmeBex.Entities.Type.Error, Value = Translate.Caliburn("Week Schedule Multiuser")}
					));
				return;
			}
            if (_startSector == -1)
            {
                _eventAggregator.PublishOnUIThreadAsync(new Error(
                    new ResultEntity() { Status = GarmeBex.Entities.Type.Error, Value = Translate.Caliburn("Start Sector")}
                ));
                return;
            }
            // Starts the write, and the result is reported from a pool thread. The name-edit
            // controls are then reset at once, without waiting for the write.
            var task = _device.WriteMultiUser(_weekScheduleMultiUser, _startSector);
            Task.Run(async () =>{ DisplayResult(await task); });
            ModifyNameVisibility = System.Windows.Visibility.Hidden;
            ApplyNameVisibility = System.Windows.Visibility.Visible;
            CancelNameVisibility = System.Windows.Visibility.Visible;
            // Assigning the name to itself goes through the Name setter, which raises
            // NotifyProperties.
            Name = _device.Name;
            NameForeground = "White";
            NameBackground = "Transparent";
        }


        /// <summary>
        /// Writes -1 for both values, the same values SubmitMultiUserConfig rejects as unset. When
        /// the call succeeds, the device returned in the result is queried again.
        /// </summary>
        public void DeleteMultiUserConfig()
        {
			var task = _device.WriteMultiUser(-1, -1);
			Task.Run(async () => {
				var result = await task;
				DisplayResult(result);
				if (result.Error == null)
				{
					QueryTarget(result.Device as IDevice);
				}
			});
			ModifyNameVisibility = Visibility.Hidden;
			ApplyNameVisibility = Visibility.Visible;
			CancelNameVisibility = Visibility.Visible;
			NameForeground = "White";
			NameBackground = "Transparent";
		}

        /// <summary>
        /// Sends the zone id and both pack-id flags exactly as they are stored now.
        /// </summary>
        public void SubmitPackId()
        {
            var task = _device.WritePackIdConfig(_zoneId, _enablePackIdCheck, _whiteListCheck);
            Task.Run(async () => { DisplayResult(await task); });
            ModifyNameVisibility = System.Windows.Visibility.Hidden;
            ApplyNameVisibility = System.Windows.Visibility.Visible;
            CancelNameVisibility = System.Windows.Visibility.Visible;
            NameForeground = "White";
            NameBackground = "Transparent";
        }

        /// <summary>
        /// Sends the backing fields, which are in device units, not the scaled values shown by the
        /// properties. Submit rebuilds the scaled fields before it calls this.
        /// </summary>
        public void SetConfig()
		{
            var task = _device.SetConfig(_accessModeCheck, _personalScheduleCheck, _permanentOpeningWeek, _permanentClosingWeek, _temporaryReleaseWeek, _openDelay, _temporaryReleaseDelay, _contactLessId, _aESMasterKey, _allowPublicCode, _muteBuzzerCheck, _tokenKey1, _tokenKey2, _timeoutReopening, _blinkingTime);
            Task.Run(async () => { DisplayResult(await task); });
		}

        /// <summary>
        /// Writes the tag id typed into TagId through the underlying DevicePlaceholder.
        /// </summary>
        public void AddTag()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.UserWrite(_tagId);
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Allowed only when the device is online, not yet coupled, and not of the Roomunit type.
        /// </summary>
        public bool CanCouple => _device.Device.State > 0 && !_isCoupled && _device.Device.TypeOfDevice != DevicePlaceholder.Roomunit;
        public void Couple()
		{
            var task = ((DevicePlaceholder)_device.Device).AddCoupling();
            Task.Run(async () => { DisplayResult(await task); });
        }
        public bool CanUncouple => IsCoupled;
        public void Uncouple()
		{
            var task = ((DevicePlaceholder)_device.Device).RemoveCoupling();
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Does nothing without a selection. Otherwise it passes the selected tag's Id with the
        /// flag true to AddRemoveUser.
        /// </summary>
        public void DeleteTagFromList()
        {
            if (SelectedTagPermission != null)
            {
                var task = ((DevicePlaceholder)_device.Device).AddRemoveUser(SelectedTagPermission.Id, true);
                Task.Run(async () => { DisplayResult(await task); });
            }
        }

        /// <summary>
        /// Stores this screen and the selected tag in the factory before publishing the event, so
        /// the modify-tag view can read them from there.
        /// </summary>
        public void ModifyTagFromList()
        {
            if (SelectedTagPermission != null)
            {
                _factory.PreviousView = this;
                _factory.TagPermission = SelectedTagPermission;
                _eventAggregator.PublishOnUIThreadAsync(new ModifyTagViewEvent());
            }
        }

        /// <summary>
        /// Clears the tag sort, starts the refresh, and on a pool thread first sets the
        /// empty-history message from the current history view, before the refresh is awaited.
        /// </summary>
        public void RefreshDevice(bool loadTags=true)
        {
            TagPermissions.SortDescriptions.Clear();
            var task = _device.Refresh();
            Task.Run(async () => 
            {
                if (!EventsHistory.MoveCurrentToFirst())
                    EmptyEventsHistoryMessageVisibility = Visibility.Visible;
                else
                    EmptyEventsHistoryMessageVisibility = Visibility.Hidden;

                var result = await task;
                // GetDeviceConfiguration sets ZoneId and both pack-id flags, and then GetPackId
                // overwrites those three from PackIdConfig, so the values from PackIdConfig are
                // the ones kept.
                GetDeviceConfiguration(_device.DeviceConfiguration);
                GetExternalReadersConfiguration(_device.DeviceExternalReaders); 
                GetDeviceCustomData(_device.DeviceCustomData);
                GetPackId(_device.PackIdConfig);
                _deviceStatus = _device.Device.State > 0 ? Translate.Caliburn("CylinderDevice_OnLine") : Translate.Caliburn("CylinderDevice_OffLine");
                _selectedOnlineRfnm = _device.SelectedRfnm;
				// _static_Check was just set from the DHCP byte, so DHCP 0 shows the static
				// address fields.
				_staticVisibility = (bool)_static_Check ? Visibility.Visible : Visibility.Hidden;
                _boardStaticVisibility = _staticVisibility;
                // Stored as 1 when the device mode is Open, and 0 for any other mode.
                _mode = _device.Mode == Mode.Open ? 1 : 0;
                _isPackIdConfigVisible = _device.PackIdConfig.Enable == 1 ? true : false;
                // OSS is shown only when the device reports at least one door name, and the
                // warning follows the same visibility.
                OSSVisibility = _device.DoorNames.Count > 0 ? Visibility.Visible : Visibility.Hidden;
                OSSWarningVisibility = OSSVisibility;
                // Only a failure is displayed. On success the device is queried again and all
                // properties are notified, with no success message.
                if (result.Error != null)
                    DisplayResult(result);
                else
                {
                    QueryTarget(result.Device as IDevice);
                    NotifyProperties();
                }
            });
        }

        /// <summary>
        /// Does the same as RefreshDevice but skips reloading the external readers and the custom
        /// I/O data. CancelName and WakeUp use it.
        /// </summary>
        public void RefreshDeviceScreen(bool loadTags =true)
        {
            TagPermissions.SortDescriptions.Clear();
            var task = _device.Refresh();
            Task.Run(async () =>
			{
                if (!EventsHistory.MoveCurrentToFirst())
                    EmptyEventsHistoryMessageVisibility = Visibility.Visible;
                else
                    EmptyEventsHistoryMessageVisibility = Visibility.Hidden;

                var result = await task;
                GetDeviceConfiguration(_device.DeviceConfiguration);
                GetPackId(_device.PackIdConfig);
                _deviceStatus = _device.Device.State > 0 ? Translate.Caliburn("CylinderDevice_OnLine") : Translate.Caliburn("CylinderDevice_OffLine");
                _selectedOnlineRfnm = _device.SelectedRfnm;
                _staticVisibility = (bool)_static_Check?Visibility.Visible:Visibility.Hidden;
                _boardStaticVisibility = _staticVisibility;
                _mode = _device.Mode == Mode.Open ? 1 : 0;
                _isPackIdConfigVisible = _device.PackIdConfig.Enable == 1 ? true : false;
                OSSVisibility = _device.DoorNames.Count>0? Visibility.Visible : Visibility.Hidden;
                OSSWarningVisibility = OSSVisibility;
                if (result.Error != null)
                    DisplayResult(result);
                else
				{
                    QueryTarget(result.Device as IDevice);
                    NotifyProperties();
                }
            });
        }

        /// <summary>
        /// Reloads the device but copies only the pack-id settings back into the screen.
        /// </summary>
        public void RefreshDevicePackId(bool loadTags = true)
        {
            TagPermissions.SortDescriptions.Clear();
            var task = _device.Refresh();
            Task.Run(async () =>
            {
                if (!EventsHistory.MoveCurrentToFirst())
                    EmptyEventsHistoryMessageVisibility = Visibility.Visible;
                else
                    EmptyEventsHistoryMessageVisibility = Visibility.Hidden;

                var result = await task;
                GetPackId(_device.PackIdConfig);

                if (result.Error != null)
                    DisplayResult(result);
                else
                {
                    QueryTarget(result.Device as IDevice);
                    NotifyProperties();
                }
            });
        }

        /// <summary>
        /// The scaled delays are written to their backing fields and notified by hand, because
        /// their setters would multiply again. A cylinder OpenDelay of 500 would become 50000
        /// through the setter.
        /// </summary>
        public void GetDeviceConfiguration(DeviceConfiguration config)
		{
            PersonalScheduleCheck = config.PersonalSchedule == 1;
            _openDelay = config.OpenDelay;
            NotifyOfPropertyChange(() => OpenDelay);
            AccessModeCheck = config.AccessMode==1;
            PermanentOpeningWeek = config.PermanentOpeningWeek;
            PermanentClosingWeek = config.PermanentClosingWeek;
            TemporaryReleaseWeek = config.TemporaryReleaseWeek;
            _temporaryReleaseDelay = config.TemporaryReleaseDelay;
            NotifyOfPropertyChange(() => TemporaryReleaseDelay);
            // Zero-padded to ten digits, so 42 becomes "0000000042".
            ContactLessId = config.ContactLessId.ToString("D10");
            StartSector = config.StartSector;
            WeekScheduleMultiUser = config.WeekScheduleMultiuser;
            _timeoutReopening = config.TimeoutReopen;
            NotifyOfPropertyChange(() => TimeoutReopening);
            _blinkingTime = config.BlinkingTime;
            NotifyOfPropertyChange(() => BlinkingTime);
            ZoneId = config.ZoneId;
            EnablePackIdCheck = config.EnablePackIdCheck == 1;
            WhiteListCheck = config.WhiteListCheck == 1;
            // Each key's bytes are reversed and written as two-digit upper-case hex, so the bytes
            // {0x01, 0xAB} become "AB01".
            MasterKey = string.Join("", config.AES128_MasterKey.Reverse().Select(z => z.ToString("X2")));
            TokenKey1 = string.Join("", config.AES128_TokenKey1.Reverse().Select(z => z.ToString("X2")));
            TokenKey2 = string.Join("", config.AES128_TokenKey2.Reverse().Select(z => z.ToString("X2")));
            DeviceIp = "" + config.NetworkConfig.Ip[0] + "." + config.NetworkConfig.Ip[1] + "." + config.NetworkConfig.Ip[2] + "." + config.NetworkConfig.Ip[3];
            Netmask = "" + config.NetworkConfig.Netmask[0] + "." + config.NetworkConfig.Netmask[1] + "." + config.NetworkConfig.Netmask[2] + "." + config.NetworkConfig.Netmask[3];
            Gateway = "" + config.NetworkConfig.Gateway[0] + "." + config.NetworkConfig.Gateway[1] + "." + config.NetworkConfig.Gateway[2] + "." + config.NetworkConfig.Gateway[3];
            // DHCP 0 checks static and 1 checks DHCP client. Any other value leaves both
            // unchecked.
            Static_Check = config.NetworkConfig.DHCP == 0;
            DHCPClient_Check = config.NetworkConfig.DHCP == 1;
            MuteBuzzerCheck = config.MuteBuzzer == 1;
		}

        public void GetPackId(PackId packid_config)
        {
            EnablePackIdCheck = packid_config.Enable == 1;
            WhiteListCheck = packid_config.Whitelist == 1;
            // The numeric zone id is shown as its decimal text.
            ZoneId = packid_config.Zone_Id.ToString();
        }

        /// <summary>
        /// Prefixes each reader with its label. SetExternalReaders sends these strings as they
        /// stand, prefix included unless it was edited.
        /// </summary>
        public void GetExternalReadersConfiguration(DeviceExternalReaders config)
        {
            ExternalReader1 = $"R1: {config.Reader1}";
            ExternalReader2 = $"R2: {config.Reader2}";
            ExternalReader3 = $"R3: {config.Reader3}";
        }

        /// <summary>
        /// Fills the existing IOConfig object in place and then notifies bindings, since the
        /// reference itself does not change.
        /// </summary>
        public void GetDeviceCustomData(DeviceCustomData data)
        {
            IOConfig.FromByteArray(data.CustomData);
            NotifyOfPropertyChange(() => IOConfig);
        }

        public bool CanWakeUp => IsCoupled;
        /// <summary>
        /// Errors and a NONE value go to DisplayResult. An Error status shows a message box and
        /// refreshes after OK, and Success refreshes at once. Other statuses do nothing.
        /// </summary>
        public void WakeUp()
		{
            var task = _device.WakeUp();
            Task.Run(async () => 
            {
                var result = await task;
                if (result.Error!=null || result.Value==DComMessages.NONE)
                    DisplayResult(result);
                else
                {
					if(result.Status==GarmeBex.Entities.Type.Error)
						if (MessageBox.Show(result.Value, "", MessageBoxButton.OK) == MessageBoxResult.OK)
                            RefreshDeviceScreen();
					if (result.Status == GarmeBex.Entities.Type.Success)
						RefreshDeviceScreen();
                }
            });
        }

        /// <summary>
        /// Changing the RFNM is allowed only while _isOffline is set.
        /// </summary>
        public bool CanChangeRFNM => _isOffline;

        /// <summary>
        /// Switches to the RFNM picker and hides the static network fields. The list offered holds
        /// only the factory instances that are online and of the Rfnm type.
        /// </summary>
        public void ChangeRFNM()
        {
            RfnmOnlineVisibility = Visibility.Visible;
            CylinderVisibility = Visibility.Hidden;
            _staticVisibility = Visibility.Hidden;
            _boardStaticVisibility = _staticVisibility;
            List<DeviceEntity> devices = new List<DeviceEntity>();
            foreach(var device in _factory.GetInstances().Where((t => t.DeviceMetaData.State>0 && ((DeviceMetaData)t.DeviceMetaData).TypeOfDevice == DevicePlaceholder.Rfnm)))
            {
                GarmeBex.Device d = device.Device;
                // Each online RFNM is wrapped in a new DeviceEntity built from its serial port,
                // name, version, state, network id, id and type.
                var rfnmEntity = new DeviceEntity(new DeviceMetaData(device.SerialPort,DrareRio.Utils.Analysing.RFNM,d.Name,d.Version.ToString(),d.State,d.NetworkId,d.Id,d.TypeOfDevice));
                devices.Add(rfnmEntity);
            }
            _onlineRfnms = devices;
            NotifyOfPropertyChange(() => OnlineRfnms);
        }

        /// <summary>
        /// Without a selection this only hides the loading indicator. Otherwise it sets the device
        /// online through the selected RFNM's Id.
        /// </summary>
        public void SetOnline()
        {
            if(SelectedOnlineRfnm != null)
            {
                var task = _device.SetOnLine(SelectedOnlineRfnm.Device.Id);
                Task.Run(async () => 
                { 
                    var result = await task; 
                    if (result.Error == null)
                    {
                        _eventAggregator.PublishOnUIThreadAsync(new Debug($"Selected rfnm : {SelectedOnlineRfnm.Device.Id}, Check box : {_static_Check}, Text box : {_deviceIP}"));
                        _eventAggregator.PublishOnUIThreadAsync(new Debug("Equals : " + (_deviceIP == SelectedOnlineRfnm.Device.Id)));
                        // The network config is written only when static addressing is checked and
                        // the typed IP equals the selected RFNM's Id. Both checks are published as
                        // debug messages first.
                        if(_static_Check == true && _deviceIP == SelectedOnlineRfnm.Device.Id)
                        {
                            _eventAggregator.PublishOnUIThreadAsync(new Debug("Write network config"));
                            // This branch runs only when _static_Check is true, so the DHCP byte
                            // written here is 0.
                            var task2 = _device.WriteNetworkConfig(_deviceIP, _netmask, _gateway, (byte)(_static_Check == true ? 0 : 1));
                            Task.Run(async () => { DisplayResult(await task2); });
                        }
                        DisplayResult(result);
                    }
                    else
                        DisplayResult(result); });
            }
            else
                LoadingVisibility = Visibility.Hidden;
        }

        /// <summary>
        /// Clears the tag sort and removes the history items from the end, one at a time, through
        /// the view cast to IList. It then queries events with the four current filters.
        /// </summary>
        public void Clear()
        {
            TagPermissions.SortDescriptions.Clear();
            IList events = EventsHistory as IList;
            while (events.Count > 0)
            {
                events.Remove(events[events.Count - 1]);
            }       
            var task =_device.GetEvent(Sequence, From, To, Count);
            Task.Run(async () => 
            { 
                var r = await task;
                // Properties are notified even when the query fails, but the empty-history message
                // is updated only on success.
                NotifyProperties();
                if (r.Error == null)
                {
                    if (!EventsHistory.MoveCurrentToFirst())
                        EmptyEventsHistoryMessageVisibility = Visibility.Visible;
                    else
                        EmptyEventsHistoryMessageVisibility = Visibility.Hidden;
                }
            });
        }

        /// <summary>
        /// Works like SetOnline but goes through the DevicePlaceholder. On success it also returns
        /// to the cylinder panel through ReplaceRfnmResult, and on failure the picker stays open.
        /// </summary>
        public void SubmitSelectRFNM()
        {
            if(SelectedOnlineRfnm!=null)
            {
                var task = ((DevicePlaceholder)_device.Device).SetOnline(SelectedOnlineRfnm.Device.Id);
                Task.Run(async () => 
                { 
                    var result = await task;
                    if (result.Error == null) 
                    {
                        _eventAggregator.PublishOnUIThreadAsync(new Debug($"Selected rfnm : {SelectedOnlineRfnm.Device.Id}, Check box : {_static_Check}, Text box : {_deviceIP}"));
                        _eventAggregator.PublishOnUIThreadAsync(new Debug("Equals : " + (_deviceIP == SelectedOnlineRfnm.Device.Id)));
                        if(_static_Check == true && _deviceIP == SelectedOnlineRfnm.Device.Id)
                        {
                            _eventAggregator.PublishOnUIThreadAsync(new Debug("Write network config"));
                            var task2 = _device.WriteNetworkConfig(_deviceIP, _netmask, _gateway, (byte)(_static_Check == true ? 0 : 1));
                            Task.Run(async () => { DisplayResult(await task2); });
                        }
                        ReplaceRfnmResult(result); 
                    }
                    else
                        DisplayResult(result);
                });
            }
        }

        /// <summary>
        /// Swaps the panels back, notifies both visibilities by name, and displays the result only
        /// when it carries no error.
        /// </summary>
        public void ReplaceRfnmResult(Result result)
        {
            RfnmOnlineVisibility = Visibility.Hidden;
            CylinderVisibility = Visibility.Visible;
            NotifyOfPropertyChange("RfnmOnlineVisibility");
            NotifyOfPropertyChange("CylinderVisibility");
            if (result.Error == null)
                DisplayResult(result);
        }

        /// <summary>
        /// Refreshes the device after showing the result, whether or not going offline succeeded.
        /// </summary>
        public void SetOffLine()
        {
            var task = ((DevicePlaceholder)_device.Device).SetOffLine();
            Task.Run(async () => { DisplayResult(await task); RefreshDevice(); });
        }

        /// <summary>
        /// Calls UpdateActivityTimer with a throwaway sender and empty args before requesting
        /// events from the device.
        /// </summary>
        public void GetEvents()
        {
            UpdateActivityTimer(new object(), new EventArgs());
            var task = _device.GetEvents();
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Reprogramming is blocked while the name is being edited.
        /// </summary>
        public bool CanReprogram => !_isModifyingName;
        public void Reprogram()
		{
            #region ask confirmation then reprogram
            // Only OK continues. The hidden and progress visibilities are set on their backing
            // fields, so they raise no notification themselves.
            if(MessageBox.Show(Translate.Caliburn("WarningEraseConfig"),"",MessageBoxButton.OKCancel,MessageBoxImage.Warning)==MessageBoxResult.OK)
            {
                _cylinderVisibility = Visibility.Hidden;
                _selectRfnmVisibility = Visibility.Hidden;
                _progressVisibility = Visibility.Visible;
                var task = _device.Reprogram();
                Task.Run(async () => { DisplayResult(await task); });
            }
            #endregion
        }

        /// <summary>
        /// Open, OpenPermanently and ClosePermanently are disabled only for the Roomunit type.
        /// </summary>
        public bool CanOpen => _device.Device.TypeOfDevice != DevicePlaceholder.Roomunit;
        public void Open()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.OpenDoor();
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Returning to normal mode requires a coupled device.
        /// </summary>
        public bool CanNormal => IsCoupled;
        public void Normal()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.SetNormal();
            Task.Run(async () => { DisplayResult(await task); });
        }

        public bool CanOpenPermanently => _device.Device.TypeOfDevice != DevicePlaceholder.Roomunit;
        public void OpenPermanently()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.SetForcedOpening();
            Task.Run(async () => { DisplayResult(await task); });
        }

        public bool CanClosePermanently => _device.Device.TypeOfDevice != DevicePlaceholder.Roomunit;
        public void ClosePermanently()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.SetForcedClosing();
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// Allowed for the room unit and master controller types only while the placeholder reports
        /// no coupling. This reads its isCoupled, not _isCoupled.
        /// </summary>
        public bool CanRestart
        {
            get
            {
				return (_device.Device.TypeOfDevice == DevicePlaceholder.Roomunit ||
						_device.Device.TypeOfDevice == DevicePlaceholder.RoomunitRev2 ||
						_device.Device.TypeOfDevice == DevicePlaceholder.RoomunitRev3 ||
						_device.Device.TypeOfDevice == DevicePlaceholder.RoomunitRev4 ||
						_device.Device.TypeOfDevice == DevicePlaceholder.RoomunitRev5 ||
						_device.Device.TypeOfDevice == DevicePlaceholder.MaseterController2 ||
						_device.Device.TypeOfDevice == DevicePlaceholder.MasterControllerRev2) && !((_device.Device as DevicePlaceholder).isCoupled);
			}
        }
        public void Restart()
        {
            var device = _device.Device as DevicePlaceholder;
            var task = device.Restart();
            Task.Run(async () => { DisplayResult(await task); });
        }

        /// <summary>
        /// An async void handler. The flag is set before the await and cleared after it, and only a
        /// failure is displayed. The guards are notified only once the test has ended.
        /// </summary>
        public async void TestBLEQuality()
        {
            if (_pingTestIsStarted || _radioTestIsStarted)
                return;
            _bleTestIsStarted = true;
            var result = await _device.TestBLEQuality();
            if (result.Error != null)
                DisplayResult(result);
            _bleTestIsStarted = false;
            NotifyOfPropertyChange(() => CanTestBLEQuality);
            NotifyOfPropertyChange(() => CanTestRadio);
            NotifyOfPropertyChange(() => CanTestPing);
        }

        /// <summary>
        /// Follows the same pattern as TestBLEQuality, with the radio flag, and blocks while a ping
        /// or BLE test runs.
        /// </summary>
        public async void TestRadio()
        {
            if (_pingTestIsStarted || _bleTestIsStarted)
                return;
            _radioTestIsStarted = true;
            var result = await _device.TestRadio();
            if(result.Error != null)
                DisplayResult(result);
            _radioTestIsStarted = false;
            NotifyOfPropertyChange(() => CanTestBLEQuality);
            NotifyOfPropertyChange(() => CanTestRadio);
            NotifyOfPropertyChange(() => CanTestPing);
        }

        /// <summary>
        /// Publishes the result's Value as a debug message whether or not the test failed, and
        /// shows no error event.
        /// </summary>
        public async void PingTest()
        {
            if (_radioTestIsStarted || _bleTestIsStarted)
                return;
            _pingTestIsStarted = true;
            var result = await _device.PingTest();
            _eventAggregator.PublishOnUIThreadAsync(new Debug(result.Value));
            _pingTestIsStarted = false;
            NotifyOfPropertyChange(() => CanTestBLEQuality);
            NotifyOfPropertyChange(() => CanTestRadio);
            NotifyOfPropertyChange(() => CanTestPing);
        }

        public void Close()
        {
            TryClose();
        }
        /// <summary>
        /// Closes the screen only when forgetting the device succeeded. On failure the error is
        /// shown and the screen stays open.
        /// </summary>
        public void Forget()
        {
            var task = _device.Forget();
            Task.Run(async () => { var res = await task;DisplayResult(res); if (res.Error == null) TryClose(); }); 
        }
        /// <summary>
        /// Scales the displayed values back into device units before sending, reversing the
        /// getters' division. Example: a cylinder OpenDelay of 5 is sent as 500. Calling Submit
        /// twice without a refresh in between sends the same values again.
        /// </summary>
        public void Submit()
        {
            // Each value is rebuilt from its getter, which rounds the raw value down to a multiple
            // of the factor. A cylinder storing 523 reads 5, so 500 is sent.
            switch (_device.Device.TypeOfDevice)
			{
				case DevicePlaceholder.AceessCylinder:
				case DevicePlaceholder.AceessCylinderPin:
				case DevicePlaceholder.AceessCylinderRev1:
                    _openDelay = OpenDelay * 100;
                    _temporaryReleaseDelay = TemporaryReleaseDelay * 10;
					break;
                // MasterController2 rebuilds only the reopening timeout and the blink time, so a
                // stored 47 becomes 40. Its open delay and release delay are sent as they are.
                case DevicePlaceholder.MaseterController2:
                    _timeoutReopening = TimeoutReopening * 10;
                    _blinkingTime = BlinkingTime * 10;
                    break;
                default:
                    _openDelay = OpenDelay * 10;
                    // On the default types the release-delay getter and setter pass values through
                    // unchanged, so this assignment leaves the field as it was.
                    TemporaryReleaseDelay = TemporaryReleaseDelay;
					break;
			}
            SetConfig();
        }

        /// <summary>
        /// An error becomes an Error event. Otherwise a Success event is published unless Value is
        /// the literal text "null". Progress is set to 100 in every case.
        /// </summary>
        public void DisplayResult(Result result)
        {
            if (result.Error != null)
            {
                _eventAggregator.PublishOnUIThreadAsync(new Error(
                    new ResultEntity() { Status = result.Status, Value = result.Error }
                    ));
            }
            else if (result.Value!="null")
            {
				_eventAggregator.PublishOnUIThreadAsync(new Success(
					new ResultEntity() { Status = result.Status, Value = result.Value }
					));
			}
            
            Progress = 100;
        }
        /// <summary>
        /// Returns true as soon as the write has started, before its result is known.
        /// </summary>
        public bool SetExternalReaders()
        {
            var task = ((DevicePlaceholder)_device.Device).WriteExternalReaders(ExternalReader1, ExternalReader2, ExternalReader3);
            Task.Run(async () => { DisplayResult(await task); });
            return true;
        }
        /// <summary>
        /// Puts the name field into edit mode: the modify button is shown, apply and cancel are
        /// hidden, and the colours become black on white.
        /// </summary>
        public void ModifyName()
        {
            ModifyNameVisibility = Visibility.Visible;
            ApplyNameVisibility = Visibility.Hidden;
            CancelNameVisibility = Visibility.Hidden;
            NameForeground = "Black";
            NameBackground = "White";
        }

        public void ApplyName()
        {
            // The Name setter has already written the typed name into _device.Name. The factory
            // receives it with the network id and type, and its return value replaces
            // _device.Device.
            _device.Device = _factory.ModifyDeviceName(_device.Device.NetworkId,_device.Device.TypeOfDevice,_device.Name);

            ModifyNameVisibility = Visibility.Hidden; 
			ApplyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Visible;
            NameForeground = "White";
            NameBackground = "Transparent";

            // Success is reported with no check of what the factory returned.
            Result result = new Result();
            result.Status = GarmeBex.Entities.Type.Success;
            result.Value = DComMessages.SUCCESSFUL;
            DisplayResult(result);
        }

		/// <summary>
		/// Restores the buttons and reloads the device screen. The name colours are not reset here.
		/// </summary>
		public void CancelName()
		{
            ModifyNameVisibility = Visibility.Hidden; 
			ApplyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Visible;
            RefreshDeviceScreen();
        }

        public void SubmitIO()
		{
			// Calls SelectBind for every index from 0 through 59, in order, before IOConfig is
			// serialised below.
			SelectBind(0);
			SelectBind(1);
			SelectBind(2);
			SelectBind(3);
			SelectBind(4);
			SelectBind(5);
			SelectBind(6);
			SelectBind(7);
			SelectBind(8);
			SelectBind(9);
			SelectBind(10);
			SelectBind(11);
			SelectBind(12);
			SelectBind(13);
			SelectBind(14);
			SelectBind(15);
			SelectBind(16);
			SelectBind(17);
			SelectBind(18);
			SelectBind(19);
			SelectBind(20);
			SelectBind(21);
			SelectBind(22);
			SelectBind(23);
			SelectBind(24);
			SelectBind(25);
			SelectBind(26);
			SelectBind(27);
			SelectBind(28);
			SelectBind(29);
			SelectBind(30);
			SelectBind(31);
			SelectBind(32);
			SelectBind(33);
			SelectBind(34);
			SelectBind(35);
			SelectBind(36);
			SelectBind(37);
			SelectBind(38);
			SelectBind(39);
			SelectBind(40);
			SelectBind(41);
			SelectBind(42);
			SelectBind(43);
			SelectBind(44);
			SelectBind(45);
			SelectBind(46);
			SelectBind(47);
			SelectBind(48);
			SelectBind(49);
			SelectBind(50);
			SelectBind(51);
			SelectBind(52);
			SelectBind(53);
			SelectBind(54);
			SelectBind(55);
			SelectBind(56);
			SelectBind(57);
			SelectBind(58);
			SelectBind(59);
			// The binds above run in any case, but the configuration is sent only while the I/O
			// section is visible.
			if(IOConfigVisibility==Visibility.Visible)
			{
				// Each element of the byte array is written as a raw byte, the same form that
				// GetDeviceCustomData reads back.
				var task = _device.WriteCustomData(IOConfig.ToByteArray());
				Task.Run(async () => { DisplayResult(await task); });
			}

        }

		public void OnWindowLoaded()
		{
		}

		public void EventList_Update(object sender, AllEventsArgs e)
		{
			// Lists for other devices are ignored. The Set in the EventsHistory setter notifies
			// the view of the new list.
			if (e.Id == _device.Device.Id)
			{
				EventsHistory = e.Events;

				if (!EventsHistory.MoveCurrentToFirst())
					EmptyEventsHistoryMessageVisibility = Visibility.Visible;
                else
                    EmptyEventsHistoryMessageVisibility = Visibility.Hidden;
            }
		}

		public void EventsHistory_CollectionChanged(object sender,NotifyCollectionChangedEventArgs e)
		{
			// Only removals are handled, and only the first removed item is used to move the
			// current position.
			if (e.Action == NotifyCollectionChangedAction.Remove)
			{
                object item = e.OldItems[0];
                if(EventsHistory.MoveCurrentTo(item))
					EventsHistory.MoveCurrentToFirst();
			}
		}

		/// <summary>
		/// After any change to the tag list, every tag row gets its _vm link set back to this
		/// screen, and the tag count is notified.
		/// </summary>
		void CollectionView_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
            foreach (TagPermissionViewModel vm in _tagPermissions)
                vm._vm = this;
            NotifyOfPropertyChange(() => NumberOfTags);
            NotifyOfPropertyChange(() => NumberOfTagsVisibility);
		}

	}
}
