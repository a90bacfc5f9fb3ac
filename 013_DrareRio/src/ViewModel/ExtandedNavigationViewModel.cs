using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

using Caliburn.Micro;

using DrareRio.Custom;
using DrareRio.Interfaces;
using DrareRio.Services;

namespace DrareRio.ViewModel
{
    public class ExtandedNavigationViewModel : Screen, INavigationViewModel
    {
        #region Properties
        #region Update
        private enum UpdateStep
        {
            None,
            UpdateInProgress,
            UpdateDone,
        }
        public string UpdateMessage => ((UpdateStep)NavigationService.Instance.updateStep) switch
                                            {
                                                UpdateStep.UpdateInProgress => "Mise-à-jour en cours",
                                                UpdateStep.UpdateDone => "Mise-à-jour terminée",
                                                _ => string.Empty,
                                            };
        public DrawingBrush UpdateLogo => ((UpdateStep)NavigationService.Instance.updateStep) switch
                                            {
                                                UpdateStep.UpdateInProgress => DrawingIcons.LogoIcon,
                                                UpdateStep.UpdateDone => DrawingIcons.OkaSwitchIcon,
                                                _ => null,
                                            };
        public int CylinderAngle
        {
            get => 
#if SOLTEDOR4K
                NavigationService.Instance.cylinderAngle;
            set => NavigationService.Instance.cylinderAngle = value;
#else
            0;
            set { }
#endif
        }
        public Visibility UpdateVisibility => ((UpdateStep)NavigationService.Instance.updateStep) switch
                                                {
                                                    UpdateStep.UpdateInProgress => Visibility.Visible,
#if SOLTEDOR4K
                                                    UpdateStep.UpdateDone when CylinderAngle == 360 => Visibility.Visible,
#else
                                                    UpdateStep.UpdateDone => Visibility.Visible,
#endif
                                                    _ => Visibility.Collapsed,
                                                };
        #endregion
        public string SoftwareVersion => SoltedorBoxApplication.Instance.VersionDrareRio;
        public string SoltedorBridgeId => SoltedorBoxApplication.Instance.SoltedorBoxId;
        public string SoltedorBridgeVersion => SoltedorBoxApplication.Instance.VersionSoltedorBox;
        public string SerialNumber => SoltedorBoxApplication.Instance.IdSerial;
        public string UserName => NavigationService.Instance.loggedUsername;
        public string SoltedorBridgeIp => SoltedorBoxApplication.Instance.IpSoltedorBox;
        public DateTime Date => TimeManager.Instance.CurrentDateTimeInSoltedorBox;
        public Dictionary<string, IScreen> ItemList => NavigationService.Instance.itemList;
        public ICollectionView ItemListView => NavigationService.Instance.itemListView;
        public IScreen SelectedItem
        {
            get => NavigationService.Instance.selectedItem;
            set => NavigationService.Instance.selectedItem = value;
        }
        public DrawingBrush Flag => NavigationService.Instance.LoadLanguage();

        public Action Collapse
        {
            get => NavigationService.Instance.Collapse;
            set => NavigationService.Instance.Collapse = value;
        }
        public Action Extend
        {
            get => NavigationService.Instance.Extend;
            set => NavigationService.Instance.Extend = value;
        }
        public Action Logout
        {
            get => NavigationService.Instance.soltedorBoxLogout;
            set => NavigationService.Instance.soltedorBoxLogout = value;
        }
        public Action Shutdown
        {
            get => NavigationService.Instance.PrepareToShutdown;
            set => NavigationService.Instance.PrepareToShutdown = value;
        }

        public Action Restore
        {
            get => NavigationService.Instance.Restore;
            set => NavigationService.Instance.Restore = value;
        }

        public Action Backup
        {
            get => NavigationService.Instance.Backup;
            set => NavigationService.Instance.Backup = value;
        }
        public Action SelectDoorFile
        {
            get => NavigationService.Instance.SelectDoorFile;
            set => NavigationService.Instance.SelectDoorFile = value;
        }

        public Action Reboot
        {
            get => NavigationService.Instance.Reboot;
            set => NavigationService.Instance.Reboot = value;
        }

        public Action ConfigureRFNM
        {
            get => NavigationService.Instance.ConfigureRFNM;
            set => NavigationService.Instance.ConfigureRFNM = value;
        }


        public Action Language
        {
            get => NavigationService.Instance.ChangeLanguage;
            set => NavigationService.Instance.ChangeLanguage = value;
        }
        public Action SystemInfo
        {
            get => NavigationService.Instance.GetInfo;
            set => NavigationService.Instance.GetInfo = value;
        }

        public Action GetLog
        {
            get => NavigationService.Instance.GetLog;
            set => NavigationService.Instance.GetLog = value;
        }

        public Action ConfigLog
        {
            get => NavigationService.Instance.ConfigLog;
            set => NavigationService.Instance.ConfigLog = value;
        }
        public Action OpenAPILogs
        {
            get => NavigationService.Instance.OpenAPILogs;
            set => NavigationService.Instance.OpenAPILogs = value;
        }

        #endregion
        #region Methods

        #region Commands
        public void LogoutButton()
        {
            NavigationService.Instance.LogoutButton();
        }
        public void ChangeLanguage()
        {
            NavigationService.Instance.ChangeLanguageDrareRio();
        }

        #endregion


        #endregion
    }
}
