using System;
using System.ComponentModel;
using System.Linq;
using System.Timers;
using System.Windows;
using System.Windows.Media;

using Caliburn.Micro;

using GarmeBex;

using DrareRio.Custom;
using DrareRio.Entities;
using DrareRio.Resources;
using DrareRio.Services;

using ExpressionBuilder.Common;
using ExpressionBuilder.Generics;

namespace DrareRio.ViewModel
{
    public class Item : Screen
    {
        public string Name { get; internal set; }
        public bool IsChecked
        {
            get => FilterManager.Instance.IsFilterChecked(Name);
            set => FilterManager.Instance.FilterCheckedChanged(Name, value);
        }
        public override string ToString()
        {
            return Name;
        }
    }
    public class DevicesPanelViewModel : Screen
    {
        #region Properties
        public DrawingBrush ExpandOrCollapseAllIcon => DeviceViewModel.RootExpanded ? DrawingIcons.MinusIcon : DrawingIcons.PlusIcon;
        public Visibility CancelSearchVisibility => string.IsNullOrEmpty(SearchText) ? Visibility.Collapsed : Visibility.Visible;

        public Visibility PlaceholderVisibility => string.IsNullOrEmpty(SearchText) ? Visibility.Visible : Visibility.Hidden;
        public string SearchText { get; set; }

        public string ExpandAllText => DeviceViewModel.RootExpanded ?
            $"{Resources.Devices_ReduceAll}" :
            $"{Resources.Devices_ExpandAll}";

        public ICollectionView OnlineDevices
        {
            get
            {
                DevicePanelService.Instance.onlineDevicesView.Filter = device =>
                {
                    var deviceentity = device as DeviceViewModel;
                    if (deviceentity.AccessMode.Equals("Online"))
                    {
                        return string.IsNullOrEmpty(SearchText) ? true : deviceentity.FilteredDevices.Any();
                    }
                    return false;

                };

                if (OnlineCheck)
                {
                    return DevicePanelService.Instance.onlineDevicesView;
                }
                else
                {
                    return null;
                }

            }
        }
        public ICollectionView OfflineDevices
        {
            get
            {
                DevicePanelService.Instance.offlineDevicesView.Filter = device =>
                {
                    var deviceentity = device as DeviceViewModel;
                    if (deviceentity.AccessMode.Equals("Offline"))
                    {
                        return string.IsNullOrEmpty(SearchText) ? true : deviceentity.FilteredDevices.Any();
                    }
                    return false;

                };
                if (OfflineCheck)
                {
                    return DevicePanelService.Instance.offlineDevicesView;
                }
                else
                {
                    return null;
                }
            }
        }
        public bool OfflineCheck { get; set; }
        public Visibility OfflineVisibility => OfflineCheck ? Visibility.Visible : Visibility.Collapsed;

        public bool OnlineCheck { get; set; }
        public Visibility OnlineVisibility => OnlineCheck ? Visibility.Visible : Visibility.Collapsed;
        public bool FilterPopup { get; set; }
        public int ActiveFilters { get; set; }
        public Visibility ActiveFiltersVisibility => ActiveFilters > 0 ? Visibility.Visible : Visibility.Hidden;
        public Visibility FilterIco => FilterPopup ? Visibility.Collapsed : Visibility.Visible;
        public Visibility LoadingVisibility =>
#if SOLTEDOR4K
                                                        DevicePanelService.Instance.LoadingIndicator ?

                                                         Visibility.Visible : Visibility.Hidden;
#else
                                                 Visibility.Hidden;
#endif


        public ICollectionView FiltersList
        {
            get
            {
                DevicePanelService.Instance.filtersView.Filter = obj =>
                {
                    var filter = obj as Item;
                    return string.IsNullOrEmpty(SearchText)
                    ? true
                    : filter.Name.IndexOf(SearchText, StringComparison.InvariantCultureIgnoreCase) >= 0;

                };
                return DevicePanelService.Instance.filtersView;
            }
        }

        public string NumberOfFilteredDevices => $"{DevicePanelService.Instance.numberOfFilteredDevices}/{DevicePanelService.Instance.numberOfDevices} {Resources.Main_FilteredDevices}";

        public Visibility NumberOfFilteredVisibility => DevicePanelService.Instance.numberOfFilteredDevices > 0 ? Visibility.Visible : Visibility.Hidden;

        public string ToolTipNumberOfDevice => $"{DevicePanelService.Instance.numberOfFilteredDevices}/{DevicePanelService.Instance.numberOfDevices}";

        #endregion

        #region Events
        #endregion

        #region Methods
        public void Clear()
        {
            DevicePanelService.Instance.FilterManager.ClearFilters();
            DevicePanelService.Instance.FilterManager.ApplyFilters();
        }
        public void RefreshDevices()
        {
            DevicePanelService.Instance.RefreshDevices();
        }
        public void EnableOrDisableFilterSelector() => FilterPopup = !FilterPopup;
        public void CancelSearchText() => SearchText = "";
        public void ClearDeviceList() => DevicePanelService.Instance.DeviceListView.Clear();
        public void ExpandOrCollapseAll() => DevicePanelService.Instance.ExpandOrCollapseAllDevices();
        public void Export() => DevicePanelService.Instance.Export();
        public void Close() => ScreenManager.Instance.CloseModal();
        public void OnSearchTextChanged()
        {
            DevicePanelService.Instance.SearchDevices(SearchText);
            DevicePanelService.Instance.filtersView.Refresh();
            NotifyOfPropertyChange(() => PlaceholderVisibility);
            NotifyOfPropertyChange(() => CancelSearchVisibility);
            NotifyOfPropertyChange();
        }
        public void OnActiveFiltersChanged() => NotifyOfPropertyChange(() => ActiveFiltersVisibility);

#if SOLTEDOR4K

        public void FillRFNMLinkededDevices()
        {
            DevicePanelService.Instance.CreateAndAssignRFLinkRelation();
            DevicePanelService.Instance.onlineDevicesView.Refresh();
            DevicePanelService.Instance.offlineDevicesView.Refresh();
        }
#endif
        #endregion
    }
}
