/*
 * Backs the devices panel: it shows the model's filtered device list as two trees, offline devices
 * in one flat list and online devices grouped under their parent, plus search, filter checkboxes,
 * bulk forget and CSV export. Search text and filter toggles restart 500 ms debounce timers whose
 * ticks call ApplyFilter on the shared DevicesModel instance. BuildTreeView rebuilds both trees
 * whenever the model raises OnDevicesUpdated or DoorsManager raises OnDoorsUpdated, while
 * OnDeviceUpdated refreshes a single node in place. Device view models are cached by id across
 * rebuilds. Close must be called to drop the event subscriptions.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.Resources;
using DrareRio.ViewModel.Popups;
using ExpressionBuilder.Generics;
using Microsoft.Win32;
using Seal.Logging;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Resources;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class DevicesPanelViewModel : Screen
    {
        #region Properties

        private readonly DispatcherTimer _searchBarTimer = new DispatcherTimer();
        private readonly DispatcherTimer _filterTimer = new DispatcherTimer();

        /// <summary>
        /// Cache of every device view model created so far, keyed by device id, so a rebuild reuses
        /// the same instance for a device instead of creating a new one.
        /// </summary>
        private readonly Dictionary<string, DeviceViewModel> _devices = new Dictionary<string, DeviceViewModel>();
        /// <summary>
        /// Top-level online nodes keyed by device id; children sit in each node's LinkedDevices,
        /// not here.
        /// </summary>
        private readonly Dictionary<string, DeviceViewModel> _rootOnlineDevices = new Dictionary<string, DeviceViewModel>();
        private readonly Dictionary<string, DeviceViewModel> _rootOfflineDevices = new Dictionary<string, DeviceViewModel>();
        /// <summary>
        /// Filter checkbox view models, keyed by group name and then by filter name, mirroring the
        /// DevicesFilterManager filter groups.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, DeviceFilterViewModel>> _listOfFilters = new Dictionary<string, Dictionary<string, DeviceFilterViewModel>>();
        private bool _isAllExpanded;
        private bool _isLoading;

        public System.Windows.Media.DrawingBrush ExpandOrCollapseAllIcon => _isAllExpanded ? Icons.CollapseAll : Icons.ExpandAll;

        public Visibility CancelSearchVisibility => string.IsNullOrWhiteSpace(SearchText) ? Visibility.Collapsed : Visibility.Visible;
        public Visibility PlaceholderVisibility => string.IsNullOrWhiteSpace(SearchText) ? Visibility.Visible : Visibility.Collapsed;

        private string _searchText;
        public string SearchText
        {
            get => _searchText;
            set
            {
                // Ordinal comparison, so a change in case alone still counts as new text and
                // restarts the search.
                if (string.Equals(_searchText, value, StringComparison.Ordinal))
                {
                    return;
                }

                _searchText = value;

                NotifyOfPropertyChange(() => CancelSearchVisibility);
                NotifyOfPropertyChange(() => PlaceholderVisibility);

                OnSearchTextChanged();
                NotifyOfPropertyChange(() => SearchText);
            }
        }

        public string ExpandAllText => _isAllExpanded ? Resources.CollapseAll : Resources.ExpandAll;


        /// <summary>
        /// False sorts before true, so devices whose status is "new" come first; OrderBy is stable,
        /// so the rest keep the dictionary's enumeration order. A new sorted sequence is built on
        /// each read, which is why rebuilds only need to raise a change notification for this
        /// property.
        /// </summary>
        public ICollectionView OnlineDevices => CollectionViewSource.GetDefaultView(_rootOnlineDevices.Values.OrderBy(p => p.DeviceData.Status != "new").ThenBy(t => t.DeviceData.Status == "new"));

        public ICollectionView OfflineDevices => CollectionViewSource.GetDefaultView(_rootOfflineDevices.Values.OrderBy(p => p.DeviceData.Status != "new").ThenBy(t => t.DeviceData.Status == "new"));

        private bool _OfflineCheck;

        public bool OfflineCheck
        {
            get => _OfflineCheck;
            set
            {
                if (_OfflineCheck == value)
                {
                    return;
                }

                _OfflineCheck = value;
                NotifyOfPropertyChange(() => OfflineVisibility);
                NotifyOfPropertyChange(() => OfflineCheck);
            }
        }

        public Visibility OfflineVisibility => OfflineCheck ? Visibility.Visible : Visibility.Collapsed;

        private bool _OnlineCheck;
        public bool OnlineCheck
        {
            get => _OnlineCheck;
            set
            {
                if (_OnlineCheck == value)
                {
                    return;
                }

                _OnlineCheck = value;
                NotifyOfPropertyChange(() => OnlineVisibility);
                NotifyOfPropertyChange(() => OnlineCheck);
            }
        }

        public Visibility OnlineVisibility => OnlineCheck ? Visibility.Visible : Visibility.Collapsed;

        private bool _filterPopup;
        public bool FilterPopup
        {
            get => _filterPopup;
            set
            {
                if (_filterPopup == value)
                {
                    return;
                }

                _filterPopup = value;

                NotifyOfPropertyChange(() => FilterPopup);
            }
        }

        private int _activeFilters;
        public int ActiveFilters
        {
            get => _activeFilters;
            set
            {
                if (_activeFilters == value)
                {
                    return;
                }

                _activeFilters = value;
                NotifyOfPropertyChange(() => ActiveFiltersVisibility);
                NotifyOfPropertyChange(() => FilterIco);
                // Calls ApplyFilter right away whenever the count changes, separately from the
                // debounced call started by the checkbox handler.
                OnActiveFiltersChanged();
                NotifyOfPropertyChange(() => ActiveFilters);
            }
        }

        public Visibility ActiveFiltersVisibility => ActiveFilters > 0 ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// The inverse of ActiveFiltersVisibility, so the plain filter icon and the active-filter
        /// count are never both shown.
        /// </summary>
        public System.Windows.Visibility FilterIco => ActiveFilters > 0 ? Visibility.Collapsed : Visibility.Visible;

        public Visibility LoadingVisibility => _isLoading ? Visibility.Visible : Visibility.Collapsed;

        public ICollectionView FiltersList => CollectionViewSource.GetDefaultView(_listOfFilters);

        /// <summary>
        /// Each of these counts re-enumerates the filtered list, so one read of
        /// ToolTipNumberOfDevice makes ten passes over it.
        /// </summary>
        private int NbRFNMV1 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.RFNM);
        private int NbRFNMV2 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.RFNMV2);

        private int NbCYLINDERV1 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.CYLINDER);
        private int NbCYLINDERV2 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.PROV2);

        private int NbACMV1 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.ACM);
        private int NbACMV2 => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.ACMV2);

        private int NbGUARD => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.GUARD);
        private int NbGUARDIAN => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.GUARDIAN);

        private int NbLoq => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.LOQ);

        private int NbUnknown => DevicesModel.Instance.FilteredDeviceList.Count(x => x.Type == DeviceEntity.Devicetype.UNKNOWN);


        private int NumberOfFiltered => DevicesModel.Instance.FilteredDeviceList.Count();

        public string NumberOfFilteredDevices
        {
            // Singular only for exactly one device: 1 gives "1 Device", 3 gives "3 Devices". Zero
            // would also be singular, but NumberOfFilteredVisibility hides the text then.
            get => NumberOfFiltered > 1 ? $@"{NumberOfFiltered.ToString()} {Resources.Devices}"
                                        : $@"{NumberOfFiltered.ToString()} {Resources.Device}";
        }

        public Visibility NumberOfFilteredVisibility => NumberOfFiltered > 0 ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// CYLINDER is labelled "Pro V1" and PROV2 "Pro V2"; each count covers only the devices
        /// currently passing the filter.
        /// </summary>
        public string ToolTipNumberOfDevice => $@"RFNM V1: {NbRFNMV1}" + "\n" +
                                        $@"RFNM V2: {NbRFNMV2}" + "\n" +
                                        $@"Pro V1: {NbCYLINDERV1}" + "\n" +
                                        $@"Pro V2: {NbCYLINDERV2}" + "\n" +
                                        $@"ACM V1: {NbACMV1}" + "\n" +
                                        $@"ACM V2: {NbACMV2}" + "\n" +
                                        $@"Guardian: {NbGUARDIAN}" + "\n" +
                                        $@"Guard: {NbGUARD}" + "\n" +
                                        $@"LoQ: {NbLoq}" + "\n" +
                                        $@"Unknown: {NbUnknown}";
        #endregion

        #region Constructor
        public DevicesPanelViewModel()
        {
            // The loading indicator stays visible until the first BuildTreeView clears it.
            _isLoading = true;
            _searchBarTimer.Interval = TimeSpan.FromMilliseconds(500);
            _searchBarTimer.Tick += SearchBarTimer_Tick;

            _filterTimer.Interval = TimeSpan.FromMilliseconds(500);
            _filterTimer.Tick += FilterTimer_Tick;

            DevicesModel.Instance.OnDeviceUpdated += Instance_OnDeviceUpdated;
            DevicesModel.Instance.OnDevicesUpdated += Instance_OnDevicesUpdated;

            DoorsManager.Instance.OnDoorsUpdated += Instance_OnDoorsUpdated;

            _isAllExpanded = true;
            // The backing fields start false, so these setter calls get past the equality guard
            // and raise notifications for both visibilities.
            OfflineCheck = true;
            OnlineCheck = true;

            foreach (KeyValuePair<string, Dictionary<string, FilterStatement<DeviceEntity>>> group in DevicesFilterManager.Instance.ListOfFilters)
            {
                _listOfFilters[group.Key] = new Dictionary<string, DeviceFilterViewModel>();
                foreach (KeyValuePair<string, FilterStatement<DeviceEntity>> line in group.Value)
                {
                    // IsChecked is set in the initializer before the handler is attached, so
                    // building the list never triggers the filter handler.
                    DeviceFilterViewModel vm = new DeviceFilterViewModel()
                                                    {
                                                        Name = line.Key,
                                                        GroupName = group.Key,
                                                        IsChecked = false,
                                                        Statements = line.Value
                                                    };

                    _listOfFilters[group.Key][line.Key] = vm;

                    vm.PropertyChanged += Vm_PropertyChangedAsync;
                }
            }
        }

        private void FilterTimer_Tick(object sender, EventArgs e)
        {
            // Stops the one-shot timer so ApplyFilter runs once per burst of toggles, not every
            // 500 ms.
            _filterTimer.Stop();
            DevicesModel.Instance.ApplyFilter();
        }

        private void Vm_PropertyChangedAsync(object sender, PropertyChangedEventArgs e)
        {
            DeviceFilterViewModel vm = sender as DeviceFilterViewModel;
            if (vm != null && e.PropertyName == nameof(DeviceFilterViewModel.IsChecked))
            {
                // Only an IsChecked change is forwarded to the filter manager.
                DevicesFilterManager.Instance.ActivateOrDeactivateFilter(vm.GroupName, vm.Name, vm.Statements, vm.IsChecked);
            }

            ActiveFilters = vm.IsChecked ? ActiveFilters + 1 : ActiveFilters - 1;

            _isLoading = true;
            NotifyOfPropertyChange(nameof(LoadingVisibility));
            // Stop then Start restarts the countdown, so ApplyFilter runs 500 ms after the last
            // toggle in a burst.
            _filterTimer.Stop();
            _filterTimer.Start();
        }

        private void SearchBarTimer_Tick(object sender, EventArgs e)
        {
            _searchBarTimer.Stop();
            // The search text is handed to the filter manager before ApplyFilter, so the filter
            // pass sees the new text.
            DevicesFilterManager.Instance.Search(SearchText);
            DevicesModel.Instance.ApplyFilter();
        }
        #endregion

        #region Actions

        public void Clear()
        {
            // Unchecking each box goes through the same PropertyChanged handler as a manual
            // uncheck, so the filter manager and the debounce timer are updated per filter.
            foreach (Dictionary<string, DeviceFilterViewModel> group in _listOfFilters.Values)
            {
                foreach (DeviceFilterViewModel line in group.Values)
                {
                    line.IsChecked = false;
                }
            }
        }

        public void RefreshDevices()
        {
            // Only starts the bridge update and shows the loading indicator; the indicator is
            // hidden again at the end of BuildTreeView.
            SoltedorBridgeModel.Instance.UpdateRoutine();
            _isLoading = true;
            NotifyOfPropertyChange(nameof(LoadingVisibility));
        }

        public void EnableOrDisableFilterSelector()
        {
            FilterPopup = true;
            // The setter skips the notification when the value is already true, so this extra call
            // re-raises it in that case too.
            NotifyOfPropertyChange(nameof(FilterPopup));
        }

        public void CancelSearchText()
        {
            SearchText = "";
        }

        public void ClearDeviceList()
        {
            // Holding F7 or F8 while invoking this takes the force path, which asks for
            // confirmation in a dialog rather than a plain yes/no box.
            if (Keyboard.IsKeyDown(Key.F7) || Keyboard.IsKeyDown(Key.F8))
            {
                ConfirmationBoxViewModel vm = new ConfirmationBoxViewModel()
                {
                    MainTitle = Resources.TitleForgetDevices,
                    DisplayName = string.Format(Resources.ForgetForceDevices),
                    SubTitle = Resources.Dangerous,
                    MainText = Resources.MsgForgetForceAll,
                    ConfirmationText = Resources.TitleForgetAll,
                    ConfirmationMsg = Resources.ConfirmationForgetForceAll
                };

                var result = NavManager.Instance.ShowDialog(vm);

                // ShowDialog returns a nullable bool; only an explicit true goes ahead, so a
                // closed or cancelled dialog does nothing.
                if (result != null && result.Value)
                {
                    Logger.Info($"Devices: forget all FORCE order.");
                    // Both paths pass RefreshDevicesAfterRequest as the callback, so the bridge is
                    // asked to update once the forget request completes.
                    GarmeBexHelper.ForgetDevices(true, RefreshDevicesAfterRequest);
                }
            }
            else
            {
                if (MessageBox.Show(Resources.QuestionForgetAll, Resources.Forget, MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                {
                    Logger.Info($@"Devices: forget new devices.");
                    GarmeBexHelper.ForgetDevices(false, RefreshDevicesAfterRequest);
                }
            }
        }

        private void RefreshDevicesAfterRequest(Result obj)
        {
            RefreshDevices();
        }

        public void ExpandOrCollapseAll()
        {
            // temp ends up as the opposite of the current state: everything expanded leads to a
            // collapse, and the other way round.
            bool temp = true;
            if (_isAllExpanded)
            {
                temp = false;
            }

            // Only root nodes are changed; the expanded state of linked child nodes is left as is.
            foreach (KeyValuePair<string, DeviceViewModel> line in _rootOfflineDevices)
            {
                line.Value.IsExpanded = temp;
            }

            foreach (KeyValuePair<string, DeviceViewModel> line in _rootOnlineDevices)
            {
                line.Value.IsExpanded = temp;
            }

            _isAllExpanded = !_isAllExpanded;

            NotifyOfPropertyChange(() => OfflineDevices);
            NotifyOfPropertyChange(() => OnlineDevices);
            NotifyOfPropertyChange(() => ExpandAllText);
            NotifyOfPropertyChange(() => ExpandOrCollapseAllIcon);
        }

        public void Export()
        {
            // Semicolon-separated, with thirteen header columns matched in order by the thirteen
            // fields added for each device below.
            string csvLine = @"DeviceId;ProductName;ParentId;TpsName;Version;IP;State;Battery;LastActivity;OSSConf;BodyNumber;BLEQuality;BLEQualityPercentage" + "\n";

            // Exports the full device list from the model, not only the devices passing the
            // current filter.
            foreach (DeviceEntity device in DevicesModel.Instance.Devices)
            {
                string line = device.Id + ";";
                line += device.Data.Product + ";";
                line += device.ParentId + ";";
                line += device.TpsName + ";";
                line += device.Details.FirmwareData.FirmwareVersion + ";";
                line += device.Details.NetworkAddress + ";";
                line += device.Status + ";";
                // The battery level is written only for battery-powered devices; otherwise null
                // concatenates as an empty field.
                line += (device.ProductPower == DeviceEntity.PowerType.BATTERY ? device.Battery : null) + ";";
                line += device.State.LastActivity.ToString() + ";";
                // The null-conditional leaves the field empty when a device has no configuration.
                line += device.Data.Configuration?.OSSConfig + ";";
                line += device.Details.ProductionData.BodyNumber + ";";
                line += device.Details.BLEQuality + ";";
                line += device.Details.BLEQualityPercentage;

                csvLine += line + "\n";
            }

            SaveFileDialog saveFileDialog = new SaveFileDialog
            {
                Filter = "CSV files|*.csv|All Filles|*.*",
                FileName = $@"{SoltedorBridgeModel.Instance.Id}" + "_DEVICES_" + DateTime.Today.ToString("yyyyMMdd"),
                DefaultExt = "csv"
            };

            if (saveFileDialog.ShowDialog() == true)
            {
                bool success = true;

                try
                {
                    using (StreamWriter sw = new StreamWriter(saveFileDialog.FileName))
                    {
                        // csvLine already ends with "\n", so WriteLine leaves one extra line break
                        // at the end of the file.
                        sw.WriteLine(csvLine);
                    }
                }
                catch (Exception ex)
                {
                    // On any write failure the exception message is shown, followed by the generic
                    // export-failed notice.
                    success = false;
                    MessageBox.Show(Resources.ErrorWithMessage, ex.Message);
                }

                if (!success)
                {
                    MessageBox.Show(Resources.ExportFailed);
                }
                else
                {
                    MessageBox.Show(Resources.ExportSuccess);
                }
            }
        }
        #endregion

        #region EventHandlers

        public void Close()
        {
            DevicesModel.Instance.OnDeviceUpdated -= Instance_OnDeviceUpdated;
            DevicesModel.Instance.OnDevicesUpdated -= Instance_OnDevicesUpdated;

            DoorsManager.Instance.OnDoorsUpdated -= Instance_OnDoorsUpdated;


            // Only the view model cache is emptied; the root dictionaries keep their entries.
            _devices.Clear();
        }
        public void OnSearchTextChanged()
        {
            _searchBarTimer.Stop();
            _searchBarTimer.Start();
            _isLoading = true;
            NotifyOfPropertyChange(nameof(LoadingVisibility));
        }

        public void OnActiveFiltersChanged()
        {
            DevicesModel.Instance.ApplyFilter();
        }

        private void Instance_OnDeviceUpdated(object sender, DeviceArgs e)
        {
            // A default KeyValuePair has a null Value, so a null Value means no match. Offline
            // devices are all stored flat at the root, so a single lookup is enough for them.
            KeyValuePair<string, DeviceViewModel> kvPair = _rootOfflineDevices.SingleOrDefault(x => x.Value.Id == e.Device.Id);

            if (kvPair.Value != null)
            {
                kvPair.Value.DeviceData.RefreshDevice(e.Device);
                NotifyOfPropertyChange("OfflineDevices");
                return;
            }

            // An online device with no parent is a root node; one with a parent is looked up under
            // that parent's LinkedDevices.
            if (string.IsNullOrEmpty(e.Device.ParentId))
            {
                kvPair = _rootOnlineDevices.SingleOrDefault(x => x.Value.Id == e.Device.Id);

                if (kvPair.Value != null)
                {
                    kvPair.Value.DeviceData.RefreshDevice(e.Device);
                }
            }
            else
            {
                kvPair = _rootOnlineDevices.SingleOrDefault(x => x.Value.Id == e.Device.ParentId);

                if (kvPair.Value != null)
                {
                    kvPair = kvPair.Value.LinkedDevices.SingleOrDefault(x => x.Value.Id == e.Device.Id);

                    if (kvPair.Value != null)
                    {
                        kvPair.Value.DeviceData.RefreshDevice(e.Device);
                    }
                }
            }


            // Raised even when no node matched, so the online view re-reads its sorted sequence
            // after every single-device update.
            NotifyOfPropertyChange("OnlineDevices");
        }

        private void PutDeviceInList(Dictionary<string, DeviceViewModel> list, DeviceEntity item)
        {
            // Three cases: already in this list, so refresh it; cached from an earlier rebuild, so
            // refresh it, drop its old children and reuse it; otherwise create a view model and
            // add it to both the cache and the list.
            if (list.ContainsKey(item.Id))
            {
                list[item.Id].RefreshDevice(item);
            }
            else
            {
                if (_devices.ContainsKey(item.Id))
                {
                    _devices[item.Id].RefreshDevice(item);
                    // Children are cleared because BuildTreeView adds them again from the current
                    // filtered list; for example, a cached parent keeps none of the children that
                    // the filter now excludes.
                    _devices[item.Id].LinkedDevices.Clear();
                    list.Add(item.Id, _devices[item.Id]);

                }
                else
                {
                    DeviceViewModel vm = new DeviceViewModel(item);
                    _devices.Add(item.Id, vm);
                    list.Add(item.Id, vm);
                }
            }
        }

        public void FillRFNMLinkededDevices()
        {
            foreach (var item in _rootOnlineDevices)
            {
                // Reads the full device list rather than the filtered one, so every child of a
                // listed root is added, even children that did not match the search.
                foreach (var product in DevicesModel.Instance.Devices.Where(x => x.ParentId == item.Key).ToList())
                {
                    if (!item.Value.LinkedDevices.ContainsKey(product.Id))
                    {
                        PutDeviceInList(item.Value.LinkedDevices, product);
                    }
                }
            }
        }

        private void BuildTreeView()
        {
            // The roots are rebuilt from scratch on each call; the node objects themselves come
            // from the _devices cache.
            _rootOnlineDevices.Clear();
            _rootOfflineDevices.Clear();

            // Offline devices go to the offline root whether or not they have a parent.
            foreach (DeviceEntity item in DevicesModel.Instance.FilteredDeviceList.Where(x => !x.IsOnline))
            {
                PutDeviceInList(_rootOfflineDevices, item);
            }

            foreach (DeviceEntity item in DevicesModel.Instance.FilteredDeviceList.Where(x => x.IsOnline))
            {
                if (string.IsNullOrEmpty(item.ParentId))
                {
                    PutDeviceInList(_rootOnlineDevices, item);
                }
                else
                {
                    // If the child is reached before its parent, the parent is fetched from the
                    // full device list and added as a root, even when the filter excluded it.
                    if (!_rootOnlineDevices.ContainsKey(item.ParentId))
                    {
                        //get parent info
                        DeviceEntity device = DevicesModel.Instance.Devices.SingleOrDefault(x => x.Id == item.ParentId);

                        // A child whose parent is not in the device list becomes a root node
                        // itself, and continue skips adding it as a linked child.
                        if (device == null)
                        {
                            PutDeviceInList(_rootOnlineDevices, item);
                            continue;
                        }
                        PutDeviceInList(_rootOnlineDevices, device);
                    }

                    // By now the parent key is certain to exist in _rootOnlineDevices, either from
                    // earlier or from the step just above.
                    PutDeviceInList(_rootOnlineDevices[item.ParentId].LinkedDevices, item);
                }
            }

            // With search text and no checked filters, matching parents also show all their
            // children, not just the children that matched.
            if (!string.IsNullOrEmpty(SearchText) && ActiveFilters == 0)
            {
                FillRFNMLinkededDevices();
            }


            NotifyOfPropertyChange("OfflineDevices");
            NotifyOfPropertyChange("OnlineDevices");
            NotifyOfPropertyChange("NumberOfFilteredVisibility");
            NotifyOfPropertyChange("NumberOfFilteredDevices");
            NotifyOfPropertyChange("ToolTipNumberOfDevice");
            // Clearing the loading flag last keeps the indicator visible until every tree and
            // counter notification has been raised.
            _isLoading = false;
            NotifyOfPropertyChange("LoadingVisibility");
        }

        private void Instance_OnDevicesUpdated(object sender, EventArgs e)
        {
            // Both model and door updates lead to a full rebuild of the trees.
            BuildTreeView();
        }

        private void Instance_OnDoorsUpdated(object sender, EventArgs e)
        {
            BuildTreeView();
        }
        #endregion
    }
}
