/*
 * Shows and edits OSS doors and links each door to at most one device through the device's
 * OSSConfig value, which has the form "SiteId.DoorId". Door lists arrive through GarmeBexHelper
 * callbacks into BuildOSSDoorList, which indexes them by that key, attaches the matching device id
 * and body number, and refreshes the bound view. AddDoor, ModifyDoor and Back switch between list
 * mode and form mode by toggling visibility properties. Submit and RemoveDoor send door and
 * device-configuration requests whose callbacks clear IsLoading and reload the list. Import,
 * Export and CheckConfiguration go through OSSImportExportFromXML, and Import runs in the
 * background with a rotating loading icon.
 */
using Caliburn.Micro;
using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Properties;
using ImportExportOSS;
using ImportExportOSS.Entities;
using Prism.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using MessageBox = System.Windows.MessageBox;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class OSSDoorsViewModel : Screen
    {
        #region Var

        /// <summary>
        /// Picker entries formatted as "Id - Name"; Submit later pulls the Id back out of the
        /// selected entry with a regex.
        /// </summary>
        private readonly List<string> _OSSDevices = new List<string>();
        /// <summary>
        /// Backing list for DoorList; it is cleared and refilled in place, so the default
        /// collection view stays bound to the same instance.
        /// </summary>
        private readonly List<OSSDoor> _doorList = new List<OSSDoor>();
        /// <summary>
        /// Doors keyed by "SiteId.DoorId", the same text that devices store in
        /// Data.Configuration.OSSConfig, so a door can be matched to its device by string equality.
        /// </summary>
        private Dictionary<string, OSSDoor> _dictionaryOssDooors = new Dictionary<string, OSSDoor>();
        #endregion

        #region Command

        private ICommand _windowLoadedCommand;
        /// <summary>
        /// Bound to the view's loaded event; it is assigned only in the constructor.
        /// </summary>
        public ICommand WindowLoadedCommand
        {
            get => _windowLoadedCommand;
            private set
            {
                if (Equals(_windowLoadedCommand, value))
                {
                    return;
                }
                _windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        private ICommand _windowUnLoadedCommand;
        /// <summary>
        /// Bound to the view's unloaded event so the device-update subscription is removed when the
        /// view closes.
        /// </summary>
        public ICommand WindowUnLoadedCommand
        {
            get => _windowUnLoadedCommand;
            private set
            {
                if (Equals(_windowUnLoadedCommand, value))
                {
                    return;
                }
                _windowUnLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowUnLoadedCommand)));
            }
        }
        #endregion

        /// <summary>
        /// GetDefaultView returns the same view for the same source list, so the Refresh call in
        /// BuildOSSDoorList updates what the UI is bound to.
        /// </summary>
        public ICollectionView DoorList => _doorList == null ? null : CollectionViewSource.GetDefaultView(_doorList);

        #region Properties

        private Visibility _list_Visibility;

        /// <summary>
        /// List_Visibility and Form_Visibility are always set to opposite values by AddDoor,
        /// ModifyDoor and Back, so only one of the two panes shows.
        /// </summary>
        public Visibility List_Visibility
        {
            get => _list_Visibility;
            set
            {
                if (_list_Visibility == value)
                {
                    return;
                }
                _list_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(List_Visibility)));
            }
        }

        private Visibility _form_Visibility;

        public Visibility Form_Visibility
        {
            get => _form_Visibility;
            set
            {
                if (_form_Visibility == value)
                {
                    return;
                }
                _form_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Form_Visibility)));
            }
        }

        private Visibility _addDoor_Visibility;
        /// <summary>
        /// AddDoor_Visibility and ModifyDoor_Visibility choose which form variant is shown while
        /// Form_Visibility is Visible.
        /// </summary>
        public Visibility AddDoor_Visibility
        {
            get => _addDoor_Visibility;
            set
            {
                if (_addDoor_Visibility == value)
                {
                    return;
                }
                _addDoor_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AddDoor_Visibility)));
            }
        }

        private Visibility _modifyDoor_Visibility;
        public Visibility ModifyDoor_Visibility
        {
            get => _modifyDoor_Visibility;
            set
            {
                if (_modifyDoor_Visibility == value)
                {
                    return;
                }
                _modifyDoor_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyDoor_Visibility)));
            }
        }

        private Visibility _loadingVisiblity;
        /// <summary>
        /// Besides the UI, this is read as the loop condition in RotateLoadIcon, so setting it to
        /// anything but Visible stops the spinner thread.
        /// </summary>
        public Visibility LoadingVisiblity
        {
            get => _loadingVisiblity;
            set
            {
                if (_loadingVisiblity == value)
                {
                    return;
                }
                _loadingVisiblity = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(LoadingVisiblity)));
            }
        }

        private Visibility _export_Visibility;
        /// <summary>
        /// Hidden while BuildOSSDoorList rebuilds the list, and shown again only when a non-null
        /// door list arrived.
        /// </summary>
        public Visibility Export_Visibility
        {
            get => _export_Visibility;
            set
            {
                if (_export_Visibility == value)
                {
                    return;
                }
                _export_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Export_Visibility)));
            }
        }


        private string _siteId;
        /// <summary>
        /// SiteId and DoorId together form the "SiteId.DoorId" key written into a device's
        /// OSSConfig by Submit.
        /// </summary>
        public string SiteId
        {
            get => _siteId;
            set
            {
                if (string.Equals(_siteId, value, StringComparison.Ordinal))
                {
                    return;
                }
                _siteId = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SiteId)));
            }
        }

        private string _doorId;
        public string DoorId
        {
            get => _doorId;
            set
            {
                if (string.Equals(_doorId, value, StringComparison.Ordinal))
                {
                    return;
                }
                _doorId = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DoorId)));
            }
        }

        private string _doorGroup;
        /// <summary>
        /// Comma-separated text: ModifyDoor joins DoorGroups with "," and Submit splits it on ","
        /// again, e.g. "A,B" becomes ["A", "B"].
        /// </summary>
        public string DoorGroup
        {
            get => _doorGroup;
            set
            {
                if (string.Equals(_doorGroup, value, StringComparison.Ordinal))
                {
                    return;
                }
                _doorGroup = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DoorGroup)));
            }
        }

        private string _defaultOpenDelay;
        /// <summary>
        /// Kept as text; when it is empty, Submit substitutes OSSDoor.DEFAULT_OPENING_TIME (or
        /// DEFAULT_EXTENDED_OPENING_TIME for the extended delay).
        /// </summary>
        public string DefaultOpenDelay
        {
            get => _defaultOpenDelay;
            set
            {
                if (string.Equals(_defaultOpenDelay, value, StringComparison.Ordinal))
                {
                    return;
                }
                _defaultOpenDelay = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DefaultOpenDelay)));
            }
        }

        private string _extendedOpenDelay;
        public string ExtendedOpenDelay
        {
            get => _extendedOpenDelay;
            set
            {
                if (string.Equals(_extendedOpenDelay, value, StringComparison.Ordinal))
                {
                    return;
                }
                _extendedOpenDelay = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ExtendedOpenDelay)));
            }
        }

        private string _name;
        public string Name
        {
            get => _name;
            set
            {
                if (string.Equals(_name, value, StringComparison.Ordinal))
                {
                    return;
                }
                _name = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Name)));
            }
        }

        private string _description;
        public string Description
        {
            get => _description;
            set
            {
                if (string.Equals(_description, value, StringComparison.Ordinal))
                {
                    return;
                }
                _description = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Description)));
            }
        }

        private string _importFilePath;
        public string ImportFilePath
        {
            get => _importFilePath;
            set
            {
                if (string.Equals(_importFilePath, value, StringComparison.Ordinal))
                {
                    return;
                }
                _importFilePath = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ImportFilePath)));
            }
        }

        private string _importFileName;
        public string ImportFileName
        {
            get => _importFileName;
            set
            {
                if (string.Equals(_importFileName, value, StringComparison.Ordinal))
                {
                    return;
                }
                _importFileName = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ImportFileName)));
            }
        }

        private string _exportFileName;
        public string ExportFileName
        {
            get => _exportFileName;
            set
            {
                if (string.Equals(_exportFileName, value, StringComparison.Ordinal))
                {
                    return;
                }
                _exportFileName = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ExportFileName)));
            }
        }

        private string _importTooltip;
        public string ImportTooltip
        {
            get => _importTooltip;
            set
            {
                if (string.Equals(_importTooltip, value, StringComparison.Ordinal))
                {
                    return;
                }
                _importTooltip = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ImportTooltip)));
            }
        }


        private string _temporyImportExportContent;
        public string TemporyImportExportContent
        {
            get => _temporyImportExportContent;
            set
            {
                if (string.Equals(_temporyImportExportContent, value, StringComparison.Ordinal))
                {
                    return;
                }
                _temporyImportExportContent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(TemporyImportExportContent)));
            }
        }

        private double _angleLoadingIcon;
        /// <summary>
        /// Changed from the RotateLoadIcon thread; it keeps decreasing without wrapping, and each
        /// 45-degree step is one frame of the icon's rotation.
        /// </summary>
        public double AngleLoadingIcon
        {
            get => _angleLoadingIcon;
            set
            {
                if (_angleLoadingIcon == value)
                {
                    return;
                }
                _angleLoadingIcon = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AngleLoadingIcon)));
            }
        }

        private string _selectedOSSDevice;
        /// <summary>
        /// Holds one "Id - Name" entry from OSSDevices, or empty when no device is chosen; Submit
        /// treats empty as "assign no device".
        /// </summary>
        public string SelectedOSSDevice
        {
            get => _selectedOSSDevice;
            set
            {
                if (string.Equals(_selectedOSSDevice, value, StringComparison.Ordinal))
                {
                    return;
                }
                _selectedOSSDevice = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedOSSDevice)));
            }
        }

        /// <summary>
        /// The list is not observable, so BuildOSSDevices raises the change notification for this
        /// property itself after refilling it.
        /// </summary>
        public List<string> OSSDevices => _OSSDevices;

        private bool _isLoading;
        /// <summary>
        /// Set to true by Submit and set back to false by each RefreshAfterSuccess or ConfigUpdate
        /// callback.
        /// </summary>
        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (_isLoading == value)
                {
                    return;
                }
                _isLoading = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }
        #endregion

        /// <summary>
        /// Starts in list mode with the form, loading icon and export button hidden.
        /// </summary>
        public OSSDoorsViewModel()
        {
            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Hidden;
            Export_Visibility = Visibility.Hidden;
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            WindowUnLoadedCommand = new DelegateCommand(OnWindowUnLoaded);

            IsLoading = false;
        }

        /// <summary>
        /// Subscribes to device updates first, then requests the door list; BuildOSSDoorList runs
        /// whenever GarmeBexHelper invokes the callback.
        /// </summary>
        public void OnWindowLoaded()
        {
            DevicesModel.Instance.OnDevicesUpdated += Instance_OnDevicesUpdated;
            GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);
            BuildOSSDevices();
        }

        /// <summary>
        /// The DevicesModel singleton holds this handler through the event, so unsubscribing stops
        /// updates reaching a closed view.
        /// </summary>
        public void OnWindowUnLoaded()
        {
            DevicesModel.Instance.OnDevicesUpdated -= Instance_OnDevicesUpdated;
        }

        /// <summary>
        /// Device changes can alter both which door maps to which device and which devices can be
        /// picked, so both lists are rebuilt.
        /// </summary>
        private void Instance_OnDevicesUpdated(object sender, EventArgs e)
        {
            GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);
            BuildOSSDevices();
        }

        /// <summary>
        /// Rebuilds the picker from DevicesModel, skipping devices with status "new", devices of
        /// type RFNM or RFNMV2, and devices whose Type is 0.
        /// </summary>
        private void BuildOSSDevices()
        {
            _OSSDevices.Clear();
            _OSSDevices.AddRange(DevicesModel.Instance.Devices.Where(x => x.State.Status != "new" && x.Type != DeviceEntity.Devicetype.RFNM && x.Type != DeviceEntity.Devicetype.RFNMV2 && x.Type != 0).Select(x => $"{x.Id} - {x.Name}"));

            NotifyOfPropertyChange("OSSDevices");
        }

        /// <summary>
        /// Clears the index first, so a null list leaves it empty. Dictionary.Add throws if two
        /// doors share the same SiteId and DoorId.
        /// </summary>
        private void FillDictionaryOssDoor(IEnumerable<OSSDoor> doorsList)
        {
            _dictionaryOssDooors.Clear();
            if (doorsList != null)
            {
                foreach (OSSDoor doors in doorsList)
                {
                    _dictionaryOssDooors.Add(doors.SiteId + "." + doors.DoorId, doors);
                }
            }
        }

        /// <summary>
        /// For each indexed door, counts the devices whose OSSConfig equals the door's key. With
        /// several matches, DeviceId and BodyNumber become the warning text followed by one line
        /// per device; for devices X and Y on "1.5", DeviceId is the warning plus "\r\nX\r\nY".
        /// With zero or one match, they take the single device's values or null. A null input
        /// leaves the list empty and the export button hidden.
        /// </summary>
        private void BuildOSSDoorList(IEnumerable<OSSDoor> doorsList)
        {
            _doorList.Clear();
            Export_Visibility = Visibility.Hidden;
            FillDictionaryOssDoor(doorsList);
            if (doorsList != null)
            {
                foreach (KeyValuePair<string, OSSDoor> kvp in _dictionaryOssDooors)
                {
                    string deviceId = "";
                    string bodynumber = "";

                    if (DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == kvp.Key).ToList().Count > 1)
                    {
                        deviceId = Resources.WarningOSSConfiguration;
                        bodynumber = Resources.WarningOSSConfiguration;
                        foreach (DeviceEntity device in DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == kvp.Key))
                        {
                            deviceId += "\r\n" + device.Id;
                            // A device without a body number is listed as Resources.Undefined, so
                            // the lines stay aligned with the device ids.
                            bodynumber += "\r\n" + (device.Details.ProductionData.BodyNumber != null ? device.Details.ProductionData.BodyNumber : Resources.Undefined);
                        }
                    }
                    else
                    {
                        // SingleOrDefault cannot find more than one match here because that case
                        // was handled above; with no match, the null-conditional yields null.
                        deviceId = DevicesModel.Instance.Devices.SingleOrDefault(x => x.Data.Configuration.OSSConfig == kvp.Key)?.Id;
                        bodynumber = DevicesModel.Instance.Devices.SingleOrDefault(x => x.Data.Configuration.OSSConfig == kvp.Key)?.Details.ProductionData.BodyNumber;
                    }

                    kvp.Value.DeviceId = deviceId;
                    kvp.Value.BodyNumber = bodynumber;
                }
                _doorList.AddRange(_dictionaryOssDooors.Values.ToList());
                Export_Visibility = Visibility.Visible;
            }
            // Needed because _doorList raises no change notifications of its own.
            DoorList.Refresh();
        }

        /// <summary>
        /// Switches to the form in modify mode and copies the door's fields in. A device is
        /// preselected only when exactly one device's OSSConfig equals door.OssId; otherwise
        /// SelectedOSSDevice keeps its current value, which is empty after Back.
        /// </summary>
        public void ModifyDoor(OSSDoor door)
        {
            if (door == null)
            {
                return;
            }

            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Visible;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Visible;

            SiteId = door.SiteId;
            DoorId = door.DoorId;
            DoorGroup = String.Join(",", door.DoorGroups);
            DefaultOpenDelay = door.DefaultOpenDelay;
            ExtendedOpenDelay = door.ExtendedOpenDelay;
            Name = door.Name;
            Description = door.Description;

            if (DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == door.OssId).ToList().Count == 1)
            {
                var device = DevicesModel.Instance.Devices.Single(x => x.Data.Configuration.OSSConfig == door.OssId);
                SelectedOSSDevice = $"{device.Id} - {device.Name}";
            }
        }

        /// <summary>
        /// Asks for confirmation, then deletes the door. The device bound to the door is found
        /// through the key under which the door is stored in the index, compared with d.Value ==
        /// door. This lookup runs before the delete request, while the index still holds the door.
        /// Only the first matching device has its OSSConfig cleared.
        /// </summary>
        public void RemoveDoor(OSSDoor door)
        {
            if (MessageBox.Show(string.Format(Resources.QuestionDeleteOSSDoor, door.SiteId, door.DoorId),
                    Resources.DeleteOSSDoor, MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                var serial = DevicesModel.Instance.Devices
                    .Where(x => x.Data.Configuration.OSSConfig == _dictionaryOssDooors.FirstOrDefault(d => d.Value == door).Key)
                    .Select(y => y.Id).FirstOrDefault();

                GarmeBexHelper.DeleteOSSDoor(door, RefreshAfterSuccess);

                if (!string.IsNullOrEmpty(serial))
                {
                    GarmeBexHelper.SetDeviceConfiguration(serial, new DeviceConfiguration() { OSSConfig = string.Empty }, ConfigUpdate);
                }
            }
        }

        /// <summary>
        /// Clears IsLoading on both success and failure, but reloads the door list only on success.
        /// </summary>
        private void RefreshAfterSuccess(Result result)
        {
            IsLoading = false;
            
            if (result.Success)
            {
                GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);
            }
        }

        /// <summary>
        /// Does not reset the form fields; they hold whatever Back last left, which is empty
        /// strings after any earlier form session.
        /// </summary>
        public void AddDoor()
        {
            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Visible;
            AddDoor_Visibility = Visibility.Visible;
            ModifyDoor_Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Returns to list mode and empties every form field, so the next AddDoor starts blank and
        /// ModifyDoor's optional preselection starts from no device.
        /// </summary>
        public void Back()
        {
            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;

            SiteId = string.Empty;
            DoorId = string.Empty;
            DoorGroup = string.Empty;
            DefaultOpenDelay = string.Empty;
            ExtendedOpenDelay = string.Empty;
            Name = string.Empty;
            Description = string.Empty;
            SelectedOSSDevice = string.Empty;
        }

        /// <summary>
        /// When a device is selected, the first "hh.hhhhhhhh" hex pattern is taken from the entry;
        /// for example, "0A.1234ABCD - Lobby" gives "0A.1234ABCD". If no device has that Id, a
        /// message is shown and nothing is sent. Otherwise, the door is saved, every device already
        /// pointing at "SiteId.DoorId" is cleared, and the selected device gets the key, with the
        /// requests issued in that order.
        /// </summary>
        public void Submit()
        {
            string serial = null;
            if (!string.IsNullOrEmpty(SelectedOSSDevice))
            {
                var deviceRegex = new Regex(@"[0-9a-fA-F]{2}\.[0-9a-fA-F]{8}");
                var resMatch = deviceRegex.Match(SelectedOSSDevice);
                if (!DevicesModel.Instance.Devices.Any(x => x.Id == resMatch.Value))
                {
                    System.Windows.MessageBox.Show("Device does'nt exist");
                    return;
                }

                serial = resMatch.Value;
            }

            // Empty delays fall back to the OSSDoor default constants, so a door is never sent
            // with blank timing values.
            var door = new OSSDoor()
            {
                SiteId = SiteId,
                DoorId = DoorId,
                DefaultOpenDelay = !string.IsNullOrEmpty(DefaultOpenDelay) ? DefaultOpenDelay : OSSDoor.DEFAULT_OPENING_TIME,
                ExtendedOpenDelay = !string.IsNullOrEmpty(ExtendedOpenDelay) ? ExtendedOpenDelay : OSSDoor.DEFAULT_EXTENDED_OPENING_TIME,
                Name = Name,
                Description = Description
            };

            // When DoorGroup is empty, DoorGroups keeps whatever value a new OSSDoor starts with.
            if (!string.IsNullOrEmpty(DoorGroup))
            {
                door.DoorGroups = DoorGroup.Split(',');
            }

            IsLoading = true;

            GarmeBexHelper.SetOSSDoor(door, RefreshAfterSuccess);

            // ToList takes a snapshot of the matching devices before any configuration requests
            // are sent.
            foreach (DeviceEntity device in DevicesModel.Instance.Devices.Where(x => x.Data.Configuration.OSSConfig == SiteId + "." + DoorId).ToList())
            {
                IsLoading = true;

                GarmeBexHelper.SetDeviceConfiguration(device.Id, new DeviceConfiguration() { OSSConfig = "" }, ConfigUpdate);
            }

                IsLoading = true;

            // serial was set above under the same condition, so it is non-null here.
            if (!string.IsNullOrEmpty(SelectedOSSDevice))
            {
                GarmeBexHelper.SetDeviceConfiguration(serial, new DeviceConfiguration() { OSSConfig = SiteId + "." + DoorId }, ConfigUpdate);
            }

            // Returns to the list right after the requests are issued, without waiting for their
            // callbacks.
            Back();
        }

        /// <summary>
        /// The blocking import runs on a thread-pool task while a separate thread spins the icon.
        /// ConfigureAwait(true) resumes on the captured context, so the message boxes and dialog
        /// that follow run where the caller did. On a failed result, only its message is shown. On
        /// success, doors and the bridge routine are refreshed and a result dialog opens;
        /// confirming it saves the import and reports success or error.
        /// </summary>
        public async void Import()
        {
            // Connection address and credentials come from MainViewModel's IP, User and Password
            // members.
            OSSImportExportFromXML import = new OSSImportExportFromXML(MainViewModel.IP, new NetworkCredential(MainViewModel.User, MainViewModel.Password));
            ImportResult resultImports = new ImportResult();

            await Task.Run(() =>
            {
                LoadingVisiblity = Visibility.Visible;
                Thread t = new Thread(RotateLoadIcon);
                t.Start();
                try
                {
                    resultImports = import.Import();
                }
                finally
                {
                    LoadingVisiblity = Visibility.Hidden;
                    // The spinner loop exits only after LoadingVisiblity leaves Visible, so hiding
                    // must come before Join or the join would wait forever.
                    t.Join();
                }
            }).ConfigureAwait(true);

            if (resultImports == null)
            {
                return;
            }

            // If not successful display the result message in a messagebox
            if (!resultImports.Result)
            {
                MessageBox.Show(resultImports.ResultMessage);
            }
            else
            {
                SoltedorBridgeModel.Instance.UpdateRoutine();
                GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);
                ImportOssDoorResultViewModel dialogVm = new ImportOssDoorResultViewModel(resultImports.Config?.ConfigName, resultImports.ResultMessage);
                var result = NavManager.Instance.ShowDialog(dialogVm);
                if (result == true)
                {
                    var success = import.SaveImportResult(resultImports);

                    if (success == false)
                    {
                        MessageBox.Show(Resources.Error);
                    }
                    else if (success == true)
                    {
                        MessageBox.Show(Resources.Success);
                    }
                }
            }
        }

        /// <summary>
        /// Shared completion callback for configuration and delete-all requests; it ignores the
        /// result, clears IsLoading and triggers the bridge update routine.
        /// </summary>
        private void ConfigUpdate(Result result)
        {
            IsLoading = false;
            SoltedorBridgeModel.Instance.UpdateRoutine();
        }

        /// <summary>
        /// After a warning confirmation, the reload is requested right after the delete request
        /// rather than inside its callback.
        /// </summary>
        public void DeleteAllDoors()
        {
            if (MessageBox.Show(Resources.DeleteAllOssDoorQuestion, "", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                GarmeBexHelper.DeleteAllOssDoor(ConfigUpdate);
                GarmeBexHelper.GetAllOSSDoors(BuildOSSDoorList);
            }
        }

        /// <summary>
        /// Runs the export on the calling thread and maps its boolean result to a failure or
        /// success message.
        /// </summary>
        public void Export()
        {
            OSSImportExportFromXML export = new OSSImportExportFromXML(MainViewModel.IP, new NetworkCredential(MainViewModel.User, MainViewModel.Password));
            bool success = export.ExportFullConfiguration();
            if (!success)
            {
                MessageBox.Show(Resources.ExportFailed);
            }
            else
            {
                MessageBox.Show(Resources.ExportSuccess);
            }
        }

        /// <summary>
        /// An empty or null report means there is nothing to show; otherwise, the report text is
        /// shown as is.
        /// </summary>
        public void CheckConfiguration()
        {
            OSSImportExportFromXML check = new OSSImportExportFromXML(MainViewModel.IP, new NetworkCredential(MainViewModel.User, MainViewModel.Password));
            var checkDoorConfig = check.CheckSystemConfiguration();

            if (string.IsNullOrEmpty(checkDoorConfig))
            {
                return;
            }

            MessageBox.Show(checkDoorConfig);
        }

        /// <summary>
        /// Steps the angle by -45 every 60 ms, one full turn per 8 steps or 480 ms, until
        /// LoadingVisiblity is no longer Visible. After about one second, the angle is near -720.
        /// It runs on its own thread and changes the property from that thread.
        /// </summary>
        public void RotateLoadIcon()
        {
            AngleLoadingIcon = 0;
            while (LoadingVisiblity == Visibility.Visible)
            {
                AngleLoadingIcon -= 45;
                Thread.Sleep(60);
            }
        }
    }
}
