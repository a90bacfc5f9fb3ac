/*
 * Turns an object number and a serial number into a set of device keys and lets the user save them
 * as a zip file. Instantiate checks both numbers against fixed patterns, locks the inputs, shows
 * loading and hands a SoltedorBoxConfig to GarmeBexHelper.Instantiate with GetInstantiateResult as
 * the callback. The callback shows the returned keys as indented JSON, hides the instantiate
 * button, builds the archive in memory and offers it through a save dialog. A reboot prompt
 * follows whenever the callback runs.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using PropertyNames = DrareRio.Properties.ViewModelPropertyNames.InstantiateViewModelPropertyNames;

namespace DrareRio.ViewModel
{
    public class InstantiateViewModel : Screen
    {
        private string _objectNumber;
        private string _serialNumber;
        private string _result;
        private Visibility _instantiateButtonVisibility;
        private bool _readOnly;
        private bool _isLoading;

        public InstantiateViewModel()
        {
            // The defaults already match the patterns Instantiate checks, so only the eight hex
            // digits need editing.
            ObjectNumber = "01.00000000";
            SerialNumber = "D0.00000000";
            InstantiateButtonVisibility = Visibility.Visible;
            IsLoading = false;
        }

        public string ObjectNumber
        {
            get => _objectNumber;
            set
            {
                if (string.Equals(_objectNumber, value, StringComparison.Ordinal))
                    return;

                _objectNumber = value;
                OnPropertyChanged(PropertyNames.ObjectNumber);
            }
        }

        public string SerialNumber
        {
            get => _serialNumber;
            set
            {
                if (string.Equals(_serialNumber, value, StringComparison.Ordinal))
                    return;

                _serialNumber = value;
                OnPropertyChanged(PropertyNames.SerialNumber);
            }
        }

        public string Result
        {
            get => _result;
            set
            {
                if (string.Equals(_result, value, StringComparison.Ordinal))
                    return;

                _result = value;
                OnPropertyChanged(PropertyNames.Result);
            }
        }

        public Visibility InstantiateButtonVisibility
        {
            get => _instantiateButtonVisibility;
            set
            {
                if (_instantiateButtonVisibility == value)
                    return;

                _instantiateButtonVisibility = value;
                OnPropertyChanged(PropertyNames.InstantiateButtonVisibility);
            }
        }

        public bool ReadOnly
        {
            get => _readOnly;
            set
            {
                if (_readOnly == value)
                    return;

                _readOnly = value;
                OnPropertyChanged(PropertyNames.ReadOnly);
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (_isLoading == value)
                    return;

                _isLoading = value;
                OnPropertyChanged(PropertyNames.IsLoading);
            }
        }

        public void Instantiate()
        {
            // Each pattern needs the literal prefix, a dot and exactly eight uppercase hex digits
            // up to the end: "01.00ABCDEF" passes, while "01.00abcdef" or the seven-digit
            // "01.0000000" fails; ObjectNumber is checked with cabinetNumber and SerialNumber with
            // objectNumber.
            Regex cabinetNumber = new (@"^01\.[0-9A-F]{8,8}?$");
            Regex objectNumber = new (@"^D0\.[0-9A-F]{8,8}?$");

            if (!cabinetNumber.IsMatch(ObjectNumber))
            {
                MessageBox.Show(Properties.Resources.MsgWrongObjectNumber);
                return;
            }

            // Both checks show the same message and return before any call is made.
            if (!objectNumber.IsMatch(SerialNumber))
            {
                MessageBox.Show(Properties.Resources.MsgWrongObjectNumber);
                return;
            }

            // Inputs become read-only and loading shows only after both checks pass; this class
            // never clears ReadOnly.
            ReadOnly = true;
            IsLoading = true;

            GarmeBexHelper.Instantiate(new SoltedorBoxConfig { ObjectNumber = ObjectNumber, SerialNumber = SerialNumber }, GetInstantiateResult);
        }

        private void GetInstantiateResult(SoltedorBoxKeys result)
        {
            IsLoading = false;
            InstantiateButtonVisibility = Visibility.Collapsed;

            // Result holds the whole SoltedorBoxKeys object as indented JSON for display.
            Result = JsonConvert.SerializeObject(result, Formatting.Indented);

            NotifyOfPropertyChange("");

            // Any keys.zip in the current working directory is deleted before the archive is
            // built; the save dialog then proposes the same name.
            if (File.Exists("keys.zip"))
            {
                File.Delete("keys.zip");
            }

            try
            {
                using (MemoryStream zipMemoryStream = new ())
                {
                    // The archive leaves the memory stream open, since disposing the archive
                    // writes the zip's closing records and the stream is read later by ToArray.
                    using (ZipArchive zip = new (zipMemoryStream, ZipArchiveMode.Create, true))
                    {
                        // First entry, named after ObjectNumber (e.g. 01.00000000.txt), holds one
                        // "name: value" line for each system key field.
                        using (Stream readMeKeys = zip.CreateEntry(ObjectNumber + ".txt").Open())
                        {
                            StringBuilder msg = new ();
                            msg.AppendLine("dombox-system-master-pub: " + result.DomboxSystemMasterPub);
                            msg.AppendLine("dombox-system-slave-pub: " + result.DomboxSystemSlavePub);
                            msg.AppendLine("dombox-system-cfg-master: " + result.DomboxSystemCfgMaster);
                            msg.AppendLine("dombox-system-cfg-slave: " + result.DomboxSystemCfgSlave);
                            msg.AppendLine("dombox-system-getKeys-MasterDeviceId: " + result.DomboxSystemGetKeysMasterDeviceId);
                            msg.AppendLine("dombox-system-getKeys-MasterPrivateKey: " + result.DomboxSystemGetKeysMasterPrivateKey);
                            msg.AppendLine("dombox-system-getKeys-SlaveDeviceId: " + result.DomboxSystemGetKeysSlaveDeviceId);
                            msg.AppendLine("dombox-system-getKeys-SlavePrivateKey: " + result.DomboxSystemGetKeysSlavePrivateKey);
                            using (StreamWriter sw = new (readMeKeys))
                            {
                                sw.Write(msg.ToString());
                            }
                        }

                        // Second entry, SerialNumber plus .keys, holds the root password and SSH
                        // key lines.
                        using (Stream readMeKeys = zip.CreateEntry(SerialNumber + ".keys").Open())
                        {
                            StringBuilder msg = new ();
                            msg.AppendLine("dombox-root-passwd: " + result.DomboxRootPasswd);
                            msg.AppendLine("dombox-root-ssh-key: " + result.DomboxRootSshKey);
                            msg.AppendLine("dombox-root-ssh-key-pub: " + result.DomboxRootSshKeyPub);
                            using (StreamWriter sw = new (readMeKeys))
                            {
                                sw.Write(msg.ToString());
                            }
                        }

                        // Third entry, SerialNumber plus .ppk, writes each string of
                        // DomboxRootSshPpk on its own line.
                        using (Stream readMeKeys = zip.CreateEntry(SerialNumber + ".ppk").Open())
                        {
                            StringBuilder msg = new ();
                            foreach (string line in result.DomboxRootSshPpk)
                            {
                                msg.AppendLine(line);
                            }
                            using (StreamWriter sw = new (readMeKeys))
                            {
                                sw.Write(msg.ToString());
                            }
                        }
                    }
                    // The dialog sits outside the archive's using block, so the zip is complete
                    // before its bytes are copied out.
                    SaveFileDialog saveFileDialog = new ()
                    {
                        FileName = "keys.zip",
                    };
                    // ShowDialog returns a nullable bool; only true writes the file, so cancelling
                    // saves nothing.
                    if (saveFileDialog.ShowDialog() == true)
                    {
                        File.WriteAllBytes(saveFileDialog.FileName, zipMemoryStream.ToArray());
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure while building or writing the archive is shown as a message and does
                // not stop the reboot prompt.
                MessageBox.Show("Exception: " + ex.Message);
            }

            // Shown after a save, a cancel or a caught exception alike.
            MessageBox.Show(Properties.Resources.PleaseReboot);
        }
    }
}
