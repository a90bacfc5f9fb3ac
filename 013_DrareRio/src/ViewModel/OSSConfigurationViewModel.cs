/*
 * Shows and edits the device's OSS configuration: an AID and start block held as hex text, DESFire
 * and MIFARE keys, the MIFARE key type and optional host public key parts. The get, key-generation
 * and remove-host-key calls to soltedor each answer with the configuration. Their callbacks copy
 * it into the properties only when Version is 1, and that is also the only place IsLoading is
 * cleared after a request. Modify and Submit switch between the display and edit panels; Submit
 * validates, posts a version 1 configuration, then reads it back.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

using Caliburn.Micro;

using DrareRio.Interfaces;

using GarmeBexHelper.Caliburn;
using GarmeBex.Endpoints.GarmeBex.Security;
using GarmeBex.Endpoints.GarmeBex;
using System.Text.RegularExpressions;
using GarmeBexHelper;
using GarmeBex.Entities;
using System.Linq;

namespace DrareRio.ViewModel
{
    public partial class OSSConfigurationViewModel : Screen
    {
        #region Fields
        public ICommand WindowLoadedCommand { get; }
        public string AID { get; set; }
        public string DesfireKey { get; set; }
        public string StartBlock { get; set; }
        public string MifareKey { get; set; }
        public string MifareKeyType { get; set; }
        public List<string> MifareKeyTypeList { get; }
        public Visibility DisplayConfiguration_Visibility { get; set; }
        public Visibility ModifyConfiguration_Visibility { get; set; }
        /// <summary>
        /// Filled only by the read-back after Submit and by GenerateNewKeys; loading and removing
        /// the host key leave them unchanged.
        /// </summary>
        public string PublicKeyModulus { get; set; }
        public string PublicKeyExponent { get; set; }
        public string HostPublicKeyModulus { get; set; }
        public string HostPublicKeyExponent { get; set; }
        public bool IsLoading { get; set; }
        #endregion

        #region Event Handlers

        //Get the OSS configuration
        public void OnWindowLoaded()
        {
            DisplayConfiguration_Visibility = Visibility.Visible;
            ModifyConfiguration_Visibility = Visibility.Collapsed;
            IsLoading = true;

            soltedor.GetOSSConfiguration(Response =>
            {
                if (Response.Result.Version == 1)
                {
                    // X2 gives upper-case hex with at least two digits: an AID of 0x00F0A1 becomes
                    // F0A1 and a start block of 4 becomes 04. An AID read as F0A1 must therefore
                    // be entered as 00F0A1 to pass Submit's six-digit check when there are no host
                    // keys.
                    AID = Response.Result.AID.ToString("X2");
                    DesfireKey = Response.Result.MasterKey;
                    StartBlock = Response.Result.StartBlock.ToString("X2");
                    MifareKey = Response.Result.MifareKey;
                    MifareKeyType = Response.Result.MifareKeyType;
                    HostPublicKeyModulus = Response.Result.HostPublicKeyModulus;
                    HostPublicKeyExponent = Response.Result.HostPublicKeyExponent;
                    IsLoading = false;
                }
            });
        }

        #endregion

        #region Methods

        //Go back to the OSS Configuration
        public void Back()
        {
            // Replaces the navigation content with the OSS configuration menu, passing true to its
            // constructor.
            this.NavigationContent = new OSSConfigurationMenuViewModel(true);
        }

        //Switch to the modify mode where you can modify the displayed values
        public void Modify()
        {
            // Only swaps panels; the bound properties keep their current values for editing.
            DisplayConfiguration_Visibility = Visibility.Collapsed;
            ModifyConfiguration_Visibility = Visibility.Visible;
        }

        //Submit a new version 1 configuration
        public void Submit()
        { 
            IsLoading = true;

            // The display panel comes back before validation, so a rejected entry returns to
            // display mode with the typed values still in the properties.
            DisplayConfiguration_Visibility = Visibility.Visible;
            ModifyConfiguration_Visibility = Visibility.Collapsed;

            OssConfiguration ossConfiguration = new OssConfiguration();
            ossConfiguration.Version = 1;

            //Without host keys, let the device regenerate keys when the configuration changes
            if (HostPublicKeyModulus == null || HostPublicKeyExponent == null)
            {
                // Without host keys the fields are checked: AID is 6 hex digits, start block 2
                // characters, DESFire key 32 and MIFARE key 12. The AID and start block are
                // checked to be hex.
                if (!Regex.IsMatch(AID, @"^[0-9A-Fa-f]+$") || AID.Length != 6 || !Regex.IsMatch(StartBlock, @"^[0-9A-Fa-f]+$") ||
                    StartBlock.Length != 2 || DesfireKey.Length != 32 || StartBlock.Length > DesfireKey.Length ||
                    MifareKey.Length != 12)
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("ManageDevices_Error_Wrong_Configuration").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading = false;
                    return;
                }
                // True lets the device regenerate keys and sequence when the configuration
                // changes; the host-key branch below sends false.
                ossConfiguration.RegenerateKeysAndSequenceIfConfigurationChanges = true;
                // The hex text is parsed as base 16: 00F0A1 gives 61601, and a start block of 0A
                // gives 10.
                ossConfiguration.AID = Convert.ToInt32(AID, 16);
                ossConfiguration.MasterKey = DesfireKey;
                ossConfiguration.StartBlock = Convert.ToInt32(StartBlock, 16);
                ossConfiguration.MifareKey = MifareKey;
                ossConfiguration.MifareKeyType = MifareKeyType;
            }

            //Use the values from the user interface, host keys included
            else
            {
                // Host keys must be 256 hex digits of modulus and 8 of exponent; the AID and
                // start block must be hex.
                if (!Regex.IsMatch(AID, @"^[0-9A-Fa-f]+$") || !Regex.IsMatch(StartBlock, @"^[0-9A-Fa-f]+$"))
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("ManageDevices_Error_Wrong_Configuration").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                    IsLoading = false;
                    return;
                }
                // In this branch the AID and start block have no length limits, unlike the branch
                // without host keys; the key lengths are checked instead.
                if (HostPublicKeyModulus.Length != 256 || HostPublicKeyExponent.Length != 8 || !Regex.IsMatch(HostPublicKeyModulus, @"^[0-9A-Fa-f]+$") ||
                    !Regex.IsMatch(HostPublicKeyExponent, @"^[0-9A-Fa-f]+$"))
                {
                    dialog.showDialog(Application.Current.MainWindow, $"{Application.Current.FindResource("ManageDevices_Error_Host_Public_Key_Modulus_Exponent")}", Application.Current.FindResource("MesErrCarac").ToString());
                    IsLoading = false;
                    return;
                }
                ossConfiguration.RegenerateKeysAndSequenceIfConfigurationChanges = false;
                ossConfiguration.AID = Convert.ToInt32(AID, 16);
                ossConfiguration.MasterKey = DesfireKey;
                ossConfiguration.StartBlock = Convert.ToInt32(StartBlock, 16);
                ossConfiguration.MifareKey = MifareKey;
                ossConfiguration.MifareKeyType = MifareKeyType;
                ossConfiguration.HostPublicKeyModulus = HostPublicKeyModulus;
                ossConfiguration.HostPublicKeyExponent = HostPublicKeyExponent;
            }
            // The post response is ignored; the settings are read back once the post has
            // completed.
            soltedor.PostOSSConfiguration(ossConfiguration, PostResponse => {

            // The read-back also fills PublicKeyModulus and PublicKeyExponent, which
            // OnWindowLoaded leaves untouched.
            soltedor.GetOSSConfiguration(Response =>
            {
                if (Response.Result.Version == 1)
                {
                    AID = Response.Result.AID.ToString("X2");
                    DesfireKey = Response.Result.MasterKey;
                    StartBlock = Response.Result.StartBlock.ToString("X2");
                    MifareKey = Response.Result.MifareKey;
                    MifareKeyType = Response.Result.MifareKeyType;
                    HostPublicKeyModulus = Response.Result.HostPublicKeyModulus;
                    HostPublicKeyExponent = Response.Result.HostPublicKeyExponent;
                    PublicKeyModulus = Response.Result.PublicKeyModulus;
                    PublicKeyExponent = Response.Result.PublicKeyExponent;
                    IsLoading = false;
                }
            });
            });
        }

        //Generate new keys
        public void GenerateNewKeys()
        {
            IsLoading = true;

            // Asks the device for new RSA1024 keys. The reply carries the full configuration,
            // which is copied in as on load, plus the device public key parts.
            soltedor.PostOSSKeysGeneration(OSSKeyType.RSA1024, Response =>
            {
                if (Response.Result.Version == 1)
                {
                    AID = Response.Result.AID.ToString("X2");
                    DesfireKey = Response.Result.MasterKey;
                    StartBlock = Response.Result.StartBlock.ToString("X2");
                    MifareKey = Response.Result.MifareKey;
                    MifareKeyType = Response.Result.MifareKeyType;
                    HostPublicKeyModulus = Response.Result.HostPublicKeyModulus;
                    HostPublicKeyExponent = Response.Result.HostPublicKeyExponent;
                    PublicKeyModulus = Response.Result.PublicKeyModulus;
                    PublicKeyExponent = Response.Result.PublicKeyExponent;
                    IsLoading = false;
                }
            });
        }

        //Remove host keys
        public void RemoveHostKey()
        {
            IsLoading = true;

            // The host key fields are copied from the reply, so they show whatever the device
            // returns after the removal.
            soltedor.PostOSSRemoveHostKey(Response =>
            {
                if (Response.Result.Version == 1)
                {
                    AID = Response.Result.AID.ToString("X2");
                    DesfireKey = Response.Result.MasterKey;
                    StartBlock = Response.Result.StartBlock.ToString("X2");
                    MifareKey = Response.Result.MifareKey;
                    MifareKeyType = Response.Result.MifareKeyType;
                    HostPublicKeyModulus = Response.Result.HostPublicKeyModulus;
                    HostPublicKeyExponent = Response.Result.HostPublicKeyExponent;
                    IsLoading = false;
                }
            });
        }

        #endregion
    }
}
