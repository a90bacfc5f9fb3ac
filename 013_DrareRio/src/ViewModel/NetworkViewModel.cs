/*
 * Edits the device's network settings: hostname, bridge address, netmask, gateway and DNS servers;
 * whether the address is static or comes from a DHCP client; and the DHCP server's range, lease
 * and on/off mode. On load it asks soltedor for the current status. Submit asks for confirmation,
 * rejects conflicting combinations of check boxes and fields, then posts an
 * InetDefinition.SubmitPack. GetNetworkConfigurationResult handles both the load answer and the
 * post answer and offers a reboot on success. A second part uploads a TLS certificate and private
 * key chosen from disk and reports through Callback; every message goes through the dialog field.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Caliburn.Micro;
using Microsoft.Win32;
using GarmeBex;
using GarmeBex.Entities;
using GarmeBexHelper;
using GarmeBexHelper.Caliburn;
using DrareRio.Interfaces;
using DrareRio.Services;
using GarmeBex.Endpoints.GarmeBex.Common;
using GarmeBex.Endpoints.GarmeBex;
using System.Text.RegularExpressions;

namespace DrareRio.ViewModel
{
    public partial class NetworkViewModel : Screen
    {

        #region Fields

        /// <summary>
        /// Created in OnWindowLoaded; Submit, Submit2 and the result handlers show all their
        /// messages through it.
        /// </summary>
        private Dialog dialog;
        #endregion

        #region Constructors

        #endregion

        #region Properties
        public ICommand WindowLoadedCommand { get; }
        public string Hostname { get; set; }
        public string Address { get; set; }
        public string Netmask { get; set; }
        public string Gateway { get; set; }
        public string DnsServer1 { get; set; }
        public string DnsServer2 { get; set; }
        public string DnsServer3 { get; set; }
        /// <summary>
        /// Paired with Static_Check to choose how the bridge gets its address; Submit reads both to
        /// detect conflicting input.
        /// </summary>
        public bool DHCPClient_Check { get; set; }
        public bool Static_Check { get; set; }
        public string StartAddress { get; set; }
        public string EndAddress { get; set; }
        public string LeaseTime { get; set; }
        /// <summary>
        /// Paired with DHCPDisable_Check. The posted DHCP server Mode is enable only when
        /// DHCPEnable_Check is true.
        /// </summary>
        public bool DHCPEnable_Check { get; set; }
        public bool DHCPDisable_Check { get; set; }

        public Visibility InetVisibility { get; } = Visibility.Hidden;
        public Visibility DHCPVisibility { get; } = Visibility.Hidden;
        public bool isEnabled { get; }
        public Visibility isVisible { get; }
        public Visibility SubmitNetworkVisibility { get; }
        # endregion
        public bool IsLoading { get; set; }

        #region Event Handlers
        public void OnWindowLoaded()
        {
            dialog = new Dialog();
            // Only the Result of the status reply is passed on, so a Success here brings up the
            // same success dialog and reboot prompt as a successful submit.
            soltedor.GetInetStatus(response => GetNetworkConfigurationResult(response.Result));
        }
        #endregion

        #region Methods
        public void Submit()
        {
            IsLoading = true;

            // Submit itself only opens the confirmation with IsLoading already set; the work
            // happens in the Yes handler below.
            dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesSubmitInformations").ToString(), Application.Current.FindResource("MesTitleApplyChanges").ToString());
            dialog.showDialogButton();
            dialog.btnOui.Click += (ev, args) =>
            {
                dialog.hideDialogButton();
                dialog.hideDialog();

                // A static address or an empty lease sends a lease of 0, which the conflict test
                // below also treats as no lease.
                if (LeaseTime == "" || Static_Check == true)
                {
                    LeaseTime = "0";
                }

                // An empty, missing or placeholder hostname is replaced with "SoltedorBox".
                if (Hostname == "" || Hostname == null || Hostname == "Hostname")
                {
                    Hostname = "SoltedorBox";
                }

                // Rejects three combinations. First, any DNS field filled while DHCPClient_Check
                // is set. Second, any DNS field filled while the DHCP server is disabled and not
                // enabled. Third, a DHCP range field or a non-zero lease with Static_Check set
                // while DHCPDisable_Check or DHCPClient_Check is also set. The tests compare with
                // the empty string, so a null field counts as filled. Example: DHCPClient_Check
                // true with DnsServer2 filled gives the MesAutreActivation error.
                if (((DnsServer1 != "" || DnsServer2 != "" || DnsServer3 != "") && DHCPClient_Check == true) || ((DnsServer1 != "" || DnsServer2 != "" || DnsServer3 != "") && DHCPDisable_Check == true && DHCPEnable_Check == false)
                || ((StartAddress != "" || EndAddress != "" || LeaseTime != "0") && Static_Check == true && (DHCPDisable_Check == true || DHCPClient_Check == true))) 
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesAutreActivation").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading = false;
                }
                else if (Regex.IsMatch(StartAddress, @"\d{1,3}[.]\d{1,3}[.]\d{1,3}[.]\d{1,3}") && Regex.IsMatch(EndAddress, @"\d{1,3}[.]\d{1,3}[.]\d{1,3}[.]\d{1,3}") && Regex.IsMatch(LeaseTime, @"\d{1,3}"))
                {
                    // The posted interface is always bridge. Origin follows Static_Check, and all
                    // three DNS fields are sent whether empty or not.
                    InetDefinition.ComponentType ComponentType = new InetDefinition.ComponentType
                    {
                        Interface = "bridge",
                        Origin = Static_Check ? "static" : "dhcp_client",
                        Name = Hostname,
                        DnsServers = new System.Collections.Generic.List<string> { DnsServer1, DnsServer2, DnsServer3 },
                        Address = Address,
                        Netmask = Netmask,
                        Gateway = Gateway
                    };
                    InetDefinition.ComponentType2 ComponentType2 = new InetDefinition.ComponentType2
                    {
                        Interface = "bridge",
                        Mode = DHCPEnable_Check ? "enable" : "disable",
                        StartAddress = StartAddress,
                        EndAddress = EndAddress,
                        LeaseTime = Convert.ToInt32(LeaseTime),
                    };
                    InetDefinition.SubmitPack SubmitPack = new InetDefinition.SubmitPack
                    {
                        Components = new System.Collections.Generic.List<InetDefinition.ComponentType> { ComponentType },
                        DhcpServer = ComponentType2
                    };

                    soltedor.PostInetSetting(SubmitPack, Response => GetNetworkConfigurationResult(Response.Result));
                }
                else if (Regex.IsMatch(StartAddress, @"\d{1,3}[.]\d{1,3}[.]\d{1,3}[.]\d{1,3}") || Regex.IsMatch(EndAddress, @"\d{1,3}[.]\d{1,3}[.]\d{1,3}[.]\d{1,3}") && Regex.IsMatch(LeaseTime, @"\d{1,3}"))
                {
                    InetDefinition.ComponentType ComponentType = new InetDefinition.ComponentType
                    {
                        Interface = "bridge",
                        Origin = "static",
                        Name = Hostname,
                        DnsServers = new System.Collections.Generic.List<string> { DnsServer1, DnsServer2, DnsServer3 },
                        Address = Address,
                        Netmask = Netmask,
                        Gateway = Gateway
                    };
                    InetDefinition.ComponentType2 ComponentType2 = new InetDefinition.ComponentType2
                    {
                        Interface = "bridge",
                        Mode = DHCPEnable_Check ? "enable" : "disable",
                        StartAddress = StartAddress,
                        EndAddress = EndAddress,
                        LeaseTime = Convert.ToInt32(LeaseTime),
                    };
                    InetDefinition.SubmitPack SubmitPack = new InetDefinition.SubmitPack
                    {
                        Components = new System.Collections.Generic.List<InetDefinition.ComponentType> { ComponentType },
                        DhcpServer = ComponentType2
                    };

                    soltedor.PostInetSetting(SubmitPack, Response => GetNetworkConfigurationResult(Response.Result));
                }
                else
                {
                    // Neither address test passed, so nothing is posted and the MesCarac error is
                    // shown.
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading = false;
                }
            };
            // Declining closes the dialog and releases the loading state without posting.
            dialog.btnNon.Click += (ev, args) =>
            {
                dialog.hideDialogButton();
                dialog.hideDialog();
                IsLoading = false;
            };
        }
        #endregion

        /// <summary>
        /// On Success, shows MesSubmitSuccess with the Yes button relabelled Reboot and No hidden;
        /// pressing it calls soltedor.Reboot with an empty callback and clears IsLoading. Any other
        /// result shows MesErrCarac and clears IsLoading at once. Each branch runs directly when
        /// the dispatcher grants access and otherwise through Invoke.
        /// </summary>
        public void GetNetworkConfigurationResult(Result result)
        {
            if (result == Result.Success)
            {
                if (Dispatcher.CurrentDispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesSubmitSuccess").ToString(), Application.Current.FindResource("MesTitleSubmit").ToString());
                    dialog.showDialogButton();
                    dialog.btnOui.Content = "Reboot";
                    dialog.btnNon.Visibility = Visibility.Hidden;
                    dialog.btnOui.Click += (ev, args) =>
                    {
                        dialog.hideDialog();
                        dialog.hideDialogButton();
                        soltedor.Reboot(Response => { });
                        IsLoading = false;
                    };
                }
                else
                {
                    Dispatcher.CurrentDispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesSubmitSuccess").ToString(), Application.Current.FindResource("MesTitleSubmit").ToString());
                        dialog.showDialogButton();
                        dialog.btnOui.Content = "Reboot";
                        dialog.btnNon.Visibility = Visibility.Hidden;
                        dialog.btnOui.Click += (ev, args) =>
                        {
                            dialog.hideDialog();
                            dialog.hideDialogButton();
                            soltedor.Reboot(Response => { });
                            IsLoading = false;
                        };
                    });
                }
            }
            else
            {
                if (Dispatcher.CurrentDispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading = false;
                }
                else
                {
                    Dispatcher.CurrentDispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                        IsLoading = false;

                    });
                }
            }
        }

        #region Domo Box
        #endregion

        #region TLS

        public string PrivateKeyName { get; set; }
        public string CertificateFileName { get; set; }
        public string CurrentCertificate { get; set; }
        public string PrivateKey { get; set; }
        public string CertificateFile { get; set; }
        public bool IsLoading2 { get; set; }

        /// <summary>
        /// Stores the chosen file's path, not its contents; the upload call receives these paths.
        /// </summary>
        public void PrivateKeyClick()
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "*.*|*.*";
            bool? result = openFileDialog.ShowDialog();
            if (result == true)
                PrivateKey = openFileDialog.FileName;
        }

        public void CertificateFileClick()
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "*.*|*.*";
            bool? result = openFileDialog.ShowDialog();
            if (result == true)
                CertificateFile = openFileDialog.FileName;
        }
        /// <summary>
        /// Checks the certificate path first, then the key path, and reports the first one missing.
        /// CurrentCertificate must also be non-null to reach the confirmation; if it is null while
        /// both files are chosen, no branch runs and nothing is shown.
        /// </summary>
        public void Submit2()
        {
            if (CertificateFile == null)
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("CertificateMissing").ToString() , Application.Current.FindResource("MesErrSubmit").ToString());
                IsLoading2 = false;
            }
            else if (PrivateKey == null)
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("PrivateKeyMissing").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                IsLoading2 = false;
            }
            else if (PrivateKey != null && CertificateFile != null && CurrentCertificate != null)
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("Submit").ToString(), Application.Current.FindResource("MesSubmitInformations").ToString());
                dialog.showDialogButton();
                dialog.btnOui.Click += (ev, args) =>
                {
                    dialog.hideDialog();
                    dialog.hideDialogButton();
                    // IsLoading2 is set only once the user confirms; declining leaves it as it
                    // was.
                    IsLoading2 = true;

                    soltedor.PostServicesCertificatesUpload(CertificateFile, PrivateKey, CurrentCertificate, response => Callback(response.Result));
                };
                dialog.btnNon.Click += (ev, args) =>
                {
                    dialog.hideDialogButton();
                    dialog.hideDialog();
                };
            }
        }
        /// <summary>
        /// Reports the upload outcome: SubmitTlsSuccess under the SubmitTlsRestart title on
        /// success, MesErrCarac otherwise, and clears IsLoading2 either way.
        /// </summary>
        public void Callback(Result result)
        {
            if (result == Result.Success)
            {
                if (Dispatcher.CurrentDispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SubmitTlsSuccess").ToString(), Application.Current.FindResource("SubmitTlsRestart").ToString());
                    IsLoading2 = false;
                }
                else
                {
                    Dispatcher.CurrentDispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("SubmitTlsSuccess").ToString(), Application.Current.FindResource("SubmitTlsRestart").ToString());
                        IsLoading2 = false;
                    });
                }
            }
            else
            {
                if (Dispatcher.CurrentDispatcher.CheckAccess())
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading2 = false;
                }
                else
                {
                    Dispatcher.CurrentDispatcher.Invoke(() =>
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                        IsLoading2 = false;
                    });
                }
            }
        }
        #endregion

    }
}
