/*
 * Backs the RFNM detail and replacement screen. It holds the selected device's identity, network
 * fields, input and output lists and UI state, with actions for test, wake-up, restart, forget and
 * replacement. Submit posts the device's address settings through soltedor.PostInetSetting.
 * SubmitReplace asks soltedor to replace an old RFNM with a new one. Both report through a dialog
 * shown on the application dispatcher. The name field has its own edit, apply and cancel states,
 * and IsLoading1 marks work in progress.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

using Caliburn.Micro;

using GarmeBex.Entities;
using DrareRio.Entities;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using DrareRio.Services;
using System.Net;
using DrareRio.ViewModel.RFNMNavigation;
using DrareRio.Interfaces;
using DrareRio.Extensions;
using GarmeBex.Endpoints.GarmeBex;
using GarmeBex.Endpoints.GarmeBex.IO.Definition;
using GarmeBex.Endpoints.GarmeBex.Device.Definition;
using GarmeBex.Endpoints.GarmeBex.Device;
using GarmeBex.Endpoints.GarmeBex.IO;
using GarmeBex.Endpoints.GarmeBex.Common;
using GarmeBexHelper.Caliburn;
using GarmeBexHelper;
using System.Windows.Controls;
using DrareRio.Enums;
using System.Windows.Resources;

namespace DrareRio.ViewModel
{
    public partial class RfnmViewModel : Screen
    {

        #region Fields
        /// <summary>
        /// Item lists for the two main inputs; each collection is created once, and only its
        /// contents change.
        /// </summary>
        public ObservableCollection<Item> MainInput1EndDevices { get; } = new ObservableCollection<Item>();
        public ObservableCollection<Item> MainInput2EndDevices { get; } = new ObservableCollection<Item>();
        public InputConfig IOConfig { get; } = new InputConfig();
        /// <summary>
        /// Get-only with null or false defaults, so these values stay as initialised unless set
        /// inside the class.
        /// </summary>
        public string Id { get; } = null;
        public string Name { get; set; } = null;
        public string Version { get; } = null;
        public SolidColorBrush StatusColor { get; }
        public string StatusName { get; } = null;
        public string LastActivity { get; } = null;
        public bool CanWakeUp { get; } = false;
        public bool CanTest { get; } = false;
        public bool CanRestart { get; } = false;
        public Visibility StaticVisibility { get; } = Visibility.Hidden;
        public bool Static_Check { get; set; } = false;
        public bool DHCPClient_Check { get; set; } = false;
        public string DeviceIp { get; set; } = null;
        public string Netmask { get; set; } = null;
        public string Gateway { get; set; } = null;
        public ICollectionView LinkedDevices { get; }
        public Visibility LinkedDeviceVisibility { get; } = Visibility.Hidden;
        public ICollectionView OldRfnms { get; }
        public DeviceEntity SelectedOldRfnm { get; set; }
        public ICollectionView OldRfnmLinkedDevices { get; }
        public ICollectionView NewRfnms { get; }
        public DeviceEntity SelectedNewRfnm { get; set; }
        public ICollectionView NewRfnmLinkedDevices { get; }
        /// <summary>
        /// Hidden until UpdateDevice receives a non-null device.
        /// </summary>
        public Visibility RfnmVisibility { get; set; } = Visibility.Hidden;
        /// <summary>
        /// Shown by Replace and hidden again by Clear.
        /// </summary>
        public Visibility ReplaceVisibility { get; set; } = Visibility.Hidden;
        /// <summary>
        /// Starts read-only; ModifyName unlocks the name field, and ApplyName or CancelName locks
        /// it again.
        /// </summary>
        public bool IsReadonly { get; set; } = true;
        public Visibility ModifyNameVisibility { get; set; } = Visibility.Visible;
        public Visibility ApplyNameVisibility { get; set; } = Visibility.Hidden;
        public Visibility CancelNameVisibility { get; set; } = Visibility.Hidden;
        /// <summary>
        /// Colours held by name. ModifyName swaps them to black on white while editing, and
        /// ApplyName and CancelName restore white on black.
        /// </summary>
        public string NameForeground { get; set; } = "White";
        public string NameBackground { get; set; } = "Black";
        public ObservableCollection<string> FunctionsMainInput { get; } = new ObservableCollection<string>();
        public ObservableCollection<string> FunctionsMainOutput { get; } = new ObservableCollection<string>();
        public ObservableCollection<string> Modes { get; } = new ObservableCollection<string>();
        public ObservableCollection<string> DependOnInput { get; } = new ObservableCollection<string>();
        /// <summary>
        /// Loading flag shared by every action of this screen.
        /// </summary>
        public bool IsLoading1 { get; set; } = false;

        #endregion

        #region Constructors
        #endregion

        #region Properties
        #endregion

        #region Event Handlers
        public void UpdateDevice(Device device)
        {
            // A null device hides the panel; any other device shows it.
            this.RfnmVisibility = device == null ? Visibility.Hidden : Visibility.Visible;
            NotifyOfPropertyChange(() => RfnmVisibility);
        }

        public void RefreshDevice()
        {
            if (Dispatcher.CurrentDispatcher.CheckAccess())
            {

            }
            else
            {
                Dispatcher.CurrentDispatcher.Invoke(() =>
                {

                });
            }
        }
        #endregion

        #region Methods
        public async void Test()
        {
            IsLoading1 = true;
            HttpStatusCode statusCode = HttpStatusCode.OK;

            if (statusCode == HttpStatusCode.OK)
            {
                // Changes the colour of the existing StatusColor brush to the LightGreen or
                // RedColor resource rather than assigning a new brush, so anything bound to the
                // brush updates.
                StatusColor.Color = (Color)Application.Current.FindResource("LightGreen");
            }
            else
            {
                StatusColor.Color = (Color)Application.Current.FindResource("RedColor");
            }
            IsLoading1 = false;
            NotifyOfPropertyChange(() => IOConfig.InputRelays);
        }
        #endregion

        public void WakeUp()
        {
            IsLoading1 = true;
            // The explicit notification makes the loading indicator appear at once.
            NotifyOfPropertyChange(() => IsLoading1);
        }

        public void Restart()
        {
            IsLoading1 = true;
            HttpStatusCode statusCode = HttpStatusCode.OK;

            if (statusCode != HttpStatusCode.OK)
            {
                // On a non-OK status the RfnmError dialog is shown and IsLoading1 stays set; only
                // the OK path clears and announces it.
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("RfnmError").ToString(), Application.Current.FindResource("MesErrRestart").ToString());
            }
            else
            {
                IsLoading1 = false;
                NotifyOfPropertyChange(() => IsLoading1);
            }
        }

        public void Forget()
        {
            IsLoading1 = true;

            // Raises change events for the old RFNM selection, list and linked devices so their
            // bindings read them again.
            NotifyOfPropertyChange(() => SelectedOldRfnm);
            NotifyOfPropertyChange(() => OldRfnms);
            NotifyOfPropertyChange(() => OldRfnmLinkedDevices);
            NotifyOfPropertyChange(() => IsLoading1);
        }

        public void Replace()
        {
            // Opens the replacement panel with both selections cleared, and announces each change
            // so the two lists and their selections refresh.
            this.ReplaceVisibility = Visibility.Visible;
            this.SelectedOldRfnm = null;
            this.SelectedNewRfnm = null;

            NotifyOfPropertyChange(() => OldRfnms);
            NotifyOfPropertyChange(() => NewRfnms);
            NotifyOfPropertyChange(() => SelectedOldRfnm);
            NotifyOfPropertyChange(() => SelectedNewRfnm);
            NotifyOfPropertyChange(() => ReplaceVisibility);
        }

        #region Submit and get dedicated functions
        public void Submit()
        {
            IsLoading1 = true;

            // Interface carries the device Id. Address, netmask and gateway are sent only with
            // Static_Check and are null for a DHCP client; no DNS servers are set.
            InetDefinition.ComponentType ComponentType = new InetDefinition.ComponentType
            {
                Interface = Id,
                Origin = Static_Check ? "static" : "dhcp_client",
                Name = Name,
                Address = (Static_Check ? DeviceIp : null),
                Netmask = (Static_Check ? Netmask : null),
                Gateway = (Static_Check ? Gateway : null)
            };
            // DhcpServer is null, so only the interface settings are posted, unlike the network
            // screen, which also sends a DHCP server block.
            InetDefinition.SubmitPack SubmitPack = new InetDefinition.SubmitPack
            {
                Components = new System.Collections.Generic.List<InetDefinition.ComponentType> { ComponentType },
                DhcpServer = null
            };

            soltedor.PostInetSetting(SubmitPack, Response => DisplayResult(Response.Result));
        }
        //Pop up display
        public void DisplayResult(Result result)
        {
            // Checks Application.Current.Dispatcher, the UI dispatcher, and calls showDialog
            // directly when already on it, otherwise through Invoke. A failure is reported with
            // the SubmitDuplication text.
            if (result == Result.Success)
            {
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesSubmitSuccess").ToString(), Application.Current.FindResource("MesTitleSubmit").ToString());
                    IsLoading1 = false;
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesSubmitSuccess").ToString(), Application.Current.FindResource("MesTitleSubmit").ToString());
                        IsLoading1 = false;
                    });
                }
            }
            else
            {
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SubmitDuplication").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading1 = false;
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SubmitDuplication").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                        IsLoading1 = false;
                    });
                }
            }
        }

        public void SubmitReplace()
        {
            // Both an old and a new RFNM must be selected; otherwise the MesNoRFNM error is shown
            // and nothing is sent.
            if (SelectedOldRfnm != null && SelectedNewRfnm != null)
            {
                // Each Definition is cast with as, so a definition of another type is passed as
                // null. The callback hands only Result on to ReplaceRfnmResult.
                soltedor.ReplaceRfnm(SelectedOldRfnm.Definition as RfnmDefinition, SelectedNewRfnm.Definition as RfnmDefinition, Response => ReplaceRfnmResult(Response.Result));
            }
            else
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesNoRFNM").ToString(), Application.Current.FindResource("MesErrReplace").ToString());
            }
        }

        //Clean the view
        public void Clear()
        {
            this.ReplaceVisibility = Visibility.Hidden;

            NotifyOfPropertyChange(() => ReplaceVisibility);
        }

        //Replace RFNM
        public void Switch()
        {
            // Returns at once, with no message, when either selection is missing.
            if (SelectedOldRfnm == null || SelectedNewRfnm == null) { return; }

            IsLoading1 = true;
            HttpStatusCode statusCode = HttpStatusCode.OK;

            if (statusCode != HttpStatusCode.OK)
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("RfnmError").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
            }
            else
            {
                IsLoading1 = false;
            }

            NotifyOfPropertyChange(() => IsLoading1);
        }

        /// <summary>
        /// Same dispatcher handling as DisplayResult, using SwitchRfnmSuccess or SwitchRfnmFail;
        /// IsLoading1 is cleared either way.
        /// </summary>
        public void ReplaceRfnmResult(Result result)
        {
            if (result == Result.Success)
            {
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SwitchRfnmSuccess").ToString(), Application.Current.FindResource("MesTitleReplace").ToString());
                    IsLoading1 = false;
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SwitchRfnmSuccess").ToString(), Application.Current.FindResource("MesTitleReplace").ToString());
                        IsLoading1 = false;
                    });
                }
            }
            else
            {
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SwitchRfnmFail").ToString(), Application.Current.FindResource("MesErrReplace").ToString());
                    IsLoading1 = false;
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SwitchRfnmFail").ToString(), Application.Current.FindResource("MesErrReplace").ToString());
                        IsLoading1 = false;
                    });
                }
            }
        }
        #endregion

        #region Modify and apply name logic
        /// <summary>
        /// ModifyName, ApplyName and CancelName change only the editing state, colours and button
        /// visibilities. None of them sends Name anywhere or restores an earlier value, so Name
        /// keeps whatever was typed.
        /// </summary>
        public void ModifyName()
        {
            this.IsReadonly = false;
            this.NameForeground = "Black";
            this.NameBackground = "White";
            ModifyNameVisibility = Visibility.Hidden;
            ApplyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Visible;
            
            NotifyOfPropertyChange(() => ModifyNameVisibility);
            NotifyOfPropertyChange(() => ApplyNameVisibility);
            NotifyOfPropertyChange(() => CancelNameVisibility);
            NotifyOfPropertyChange(() => IsReadonly);
            NotifyOfPropertyChange(() => NameForeground);
            NotifyOfPropertyChange(() => NameBackground);
        }

        public void ApplyName()
        {
            // ApplyName and CancelName end in the same state.
            this.IsReadonly = true;
            this.NameForeground = "White";
            this.NameBackground = "Black";
            ApplyNameVisibility = Visibility.Hidden;
            ModifyNameVisibility = Visibility.Visible;
            CancelNameVisibility = Visibility.Hidden;
            
            NotifyOfPropertyChange(() => ModifyNameVisibility);
            NotifyOfPropertyChange(() => ApplyNameVisibility);
            NotifyOfPropertyChange(() => CancelNameVisibility);
            NotifyOfPropertyChange(() => IsReadonly);
            NotifyOfPropertyChange(() => NameForeground);
            NotifyOfPropertyChange(() => NameBackground);
        }

        public void CancelName()
        {
            this.IsReadonly = true;
            this.NameForeground = "White";
            this.NameBackground = "Black";
            CancelNameVisibility = Visibility.Hidden;
            ApplyNameVisibility = Visibility.Hidden;
            ModifyNameVisibility = Visibility.Visible;

            NotifyOfPropertyChange(() => ModifyNameVisibility);
            NotifyOfPropertyChange(() => ApplyNameVisibility);
            NotifyOfPropertyChange(() => CancelNameVisibility);
            NotifyOfPropertyChange(() => IsReadonly);
            NotifyOfPropertyChange(() => NameForeground);
            NotifyOfPropertyChange(() => NameBackground);
        }
        #endregion

        public void SubmitIO()
        {
            IsLoading1 = true;
            HttpStatusCode statusCode = HttpStatusCode.OK;
            
            if (statusCode == HttpStatusCode.OK)
            {
                // An OK status makes the navigation panel visible; IsLoading1 is cleared on both
                // paths.
                NavigationVisibility = Visibility.Visible;
            }
            else
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrDefDev").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
            }

            IsLoading1 = false;
            NotifyOfPropertyChange(() => IsLoading1);
        }

        public void OnWindowLoaded()
        {
        }
    }
}
