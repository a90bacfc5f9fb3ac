/*
 * Runs a step-by-step Caliburn.Micro screen that edits a CSV list of device network settings and
 * then runs the external SyteNo tool on that list. Step moves from stick plugging to file
 * selection, list editing, entry editing and execution, and every change of Step is followed by a
 * notify-all so the Visibility properties derived from Step refresh. ReadFile fills Configs;
 * AddDevice, ModifyDevice, Add and RemoveDevice edit it; Configure writes it back just before it
 * starts the tool on that file. InitSoltedorProcess starts the tool and sends its output lines
 * either to GetDeviceName, which takes a serial number during auto-detection, or to Output. Stop
 * kills the running process.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Data;
using Caliburn.Micro;
using DrareRio.Model;
using DrareRio.Properties;
using SoltedorBoxRecipes;
using Seal.Logging;
using System.Net;
using System.Threading;
using Microsoft.Win32;

namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    public class ConfigureRFNMViewModel : Screen, IDisposable
    {
        /// <summary>
        /// Configure writes this as the first line, which ReadFile skips. SyteNo reads the file
        /// by this header and takes every other line as an entry.
        /// </summary>
        private const string HEADER = "SerialNumber;Dhcp;IpAddress;Subnetmask;Gateway;ServerIp";
        /// <summary>
        /// Relative path, so it resolves against the working directory. The constructor creates
        /// this file with only HEADER, and AutoDetect hands it to the tool.
        /// </summary>
        private const string FILETESTPATH = "device.csv";
        private const string EXECPATH = "SyteNo\\SyteNo.exe";
        private const string DEFAULTNETMASK = "255.255.255.0";
        /// <summary>
        /// Appended after the quoted file name whenever InitSoltedorProcess gets a non-empty
        /// addArgument.
        /// </summary>
        private const string COMPLETEEXECPATH = " /b /ScanTime 30000";

        /// <summary>
        /// Holds -1 while a new entry is being added; otherwise it is the position in Configs of
        /// the entry being edited. Add resets it to -1 after every successful store.
        /// </summary>
        private int _modificationIndex;
        /// <summary>
        /// The tool process started by the last successful InitSoltedorProcess call; Stop sets it
        /// back to null only if it was still running.
        /// </summary>
        private Process _soltedorDevice;

        /// <summary>
        /// A plain field with no change notification, so each assignment must be followed by
        /// NotifyOfPropertyChange(string.Empty) for the *_Visibility bindings to update.
        /// </summary>
        private ConfigurationStep Step;
        private List<RFNMConfiguration> Configs;

        private bool _rfMode;
        private string _fileName;
        private string _serialNumber;
        private string _ipAddress;
        private string _subnetmask;
        private string _gateway;
        private string _serverIp;
        private bool _dhcpCheck;
        private bool _staticCheck;
        private string _output;
        private Visibility _msgShowWakupCarVisibility;
        private bool _autoDetectPopupIsOpen;

        public ConfigureRFNMViewModel()
        {
            // Reloads the CSV path saved by LoadFile so the file selector starts with the last
            // file used.
            DisplayName = Resources.RFNMConfig;
            FileName = DrareRio.Properties.Settings.Default.DeviceConfig;
            Step = ConfigurationStep.PlugSoltedorStick;

            // An empty property name tells WPF that every property changed.
            NotifyOfPropertyChange(string.Empty);
            DHCP_Check = true;
            Configs = new List<RFNMConfiguration>();
            _modificationIndex = -1;

            // Creates the auto-detect file once so the tool always has a file with only the header
            // to read.
            if (!File.Exists(FILETESTPATH))
            {
                File.WriteAllText(FILETESTPATH, HEADER);
            }
        }

        public ICollectionView DeviceConfigList
        {
            get
            {
                // Guards against a null list; the constructor always sets Configs, so this returns
                // null only if the property is read during construction, before that assignment.
                if (Configs == null)
                {
                    return null;
                }

                return CollectionViewSource.GetDefaultView(Configs);
            }
        }

        public bool RFMode
        {
            get { return _rfMode; }
            set
            {
                if (_rfMode == value)
                {
                    return;
                }

                _rfMode = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(RFMode)));
            }
        }

        public string FileName
        {
            get { return _fileName; }
            set
            {
                if (string.Equals(_fileName, value, StringComparison.Ordinal))
                {
                    return;
                }

                _fileName = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(FileName)));
            }
        }

        public string SerialNumber
        {
            get { return _serialNumber; }
            set
            {
                if (string.Equals(_serialNumber, value, StringComparison.Ordinal))
                {
                    return;
                }

                _serialNumber = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SerialNumber)));
            }
        }

        public string IpAddress
        {
            get { return _ipAddress; }
            set
            {
                if (string.Equals(_ipAddress, value, StringComparison.Ordinal))
                {
                    return;
                }

                _ipAddress = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IpAddress)));
            }
        }

        public string Subnetmask
        {
            get { return _subnetmask; }
            set
            {
                if (string.Equals(_subnetmask, value, StringComparison.Ordinal))
                {
                    return;
                }

                _subnetmask = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Subnetmask)));
            }
        }

        public string Gateway
        {
            get { return _gateway; }
            set
            {
                if (string.Equals(_gateway, value, StringComparison.Ordinal))
                {
                    return;
                }

                _gateway = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Gateway)));
            }
        }

        public string ServerIp
        {
            get { return _serverIp; }
            set
            {
                if (string.Equals(_serverIp, value, StringComparison.Ordinal))
                {
                    return;
                }

                _serverIp = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ServerIp)));
            }
        }

        public bool DHCP_Check
        {
            get { return _dhcpCheck; }
            set
            {
                if (_dhcpCheck == value)
                {
                    return;
                }

                _dhcpCheck = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DHCP_Check)));
            }
        }

        public bool Static_Check
        {
            get { return _staticCheck; }
            set
            {
                if (_staticCheck == value)
                {
                    return;
                }

                _staticCheck = value;
                // StaticConfiguration_Visibility has no setter of its own, so its change is raised
                // here together with the checkbox.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(StaticConfiguration_Visibility)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Static_Check)));
            }
        }

        public string Output
        {
            get { return _output; }
            set
            {
                if (string.Equals(_output, value, StringComparison.Ordinal))
                {
                    return;
                }

                _output = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Output)));
            }
        }

        /// <summary>
        /// A non-negative index means ModifyDevice is editing an entry, so the button and title
        /// read as Modify instead of Add.
        /// </summary>
        public string ModifyButtonText => _modificationIndex != -1
            ? Resources.Modify
            : Resources.Add;

        public string ModifyTitleText => _modificationIndex != -1
            ? Resources.ModifyRFNMConfig
            : Resources.AddRFNMConfig;

        /// <summary>
        /// This and the next four properties show exactly one panel, the one that matches Step.
        /// </summary>
        public Visibility PlugSoltedorStick_Visibility
        {
            get
            {
                return Step == ConfigurationStep.PlugSoltedorStick
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        public Visibility FileSelector_Visibility
        {
            get
            {
                return Step == ConfigurationStep.FileSelector
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        public Visibility Configuration_Visibility
        {
            get
            {
                return Step == ConfigurationStep.Configuration
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        public Visibility AddDevice_Visibility
        {
            get
            {
                return Step == ConfigurationStep.AddDevice
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        public Visibility Execution_Visibility
        {
            get
            {
                return Step == ConfigurationStep.Execution
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Visible when no process is held or the held one has exited. It is only re-read on a
        /// notify-all, which soltedorDevice_OutputDataReceived raises for every output line.
        /// </summary>
        public Visibility RestartExecution_Visibility
        {
            get
            {
                return _soltedorDevice != null && !_soltedorDevice.HasExited
                    ? Visibility.Collapsed
                    : Visibility.Visible;
            }
        }

        public Visibility StaticConfiguration_Visibility
        {
            get { return Static_Check ? Visibility.Visible : Visibility.Collapsed; }
        }

        public Visibility MsgShowWakupCar_visibility
        {
            get { return _msgShowWakupCarVisibility; }
            set
            {
                if (_msgShowWakupCarVisibility == value)
                {
                    return;
                }

                _msgShowWakupCarVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MsgShowWakupCar_visibility)));
            }
        }

        public bool AutoDetectPopup_IsOpen
        {
            get { return _autoDetectPopupIsOpen; }
            set
            {
                if (_autoDetectPopupIsOpen == value)
                {
                    return;
                }

                _autoDetectPopupIsOpen = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AutoDetectPopup_IsOpen)));
            }
        }

        /// <summary>
        /// Selects RF mode, which later means no "bluetooth" argument and the wake-up message in
        /// Configure, and moves on to file selection.
        /// </summary>
        public void RFConfiguration()
        {
            RFMode = true;
            Step = ConfigurationStep.FileSelector;
            NotifyOfPropertyChange(string.Empty);
        }

        public void BLEConfiguration()
        {
            RFMode = false;
            Step = ConfigurationStep.FileSelector;
            NotifyOfPropertyChange(string.Empty);
        }

        public void GetGateway()
        {
            if (string.IsNullOrEmpty(IpAddress) || string.IsNullOrEmpty(Subnetmask))
            {
                return;
            }

            var ipSplitted = IpAddress.Split('.');
            if (ipSplitted.Length != 4)
            {
                return;
            }

            ipSplitted[3] = "254";
            Gateway = string.Join(".", ipSplitted);
        }

        /// <summary>
        /// Fills in a fixed /24 mask once an IP address has been entered, whatever that address is.
        /// </summary>
        public void GetSubnetmask()
        {
            if (string.IsNullOrEmpty(IpAddress))
            {
                return;
            }

            Subnetmask = DEFAULTNETMASK;
        }

        public void GetServerIP()
        {
            // Copies the bridge host only when it parses as a literal IP address; a host name
            // leaves ServerIp unchanged.
            if (string.IsNullOrEmpty(IpAddress) || !IPAddress.TryParse(SoltedorBridgeModel.Instance.Host, out _))
            {
                return;
            }

            ServerIp = SoltedorBridgeModel.Instance.Host;
        }

        /// <summary>
        /// Checks run in order: the executable must exist, then the process must hold the
        /// Administrator role. Either failure shows a message and closes the screen without
        /// starting anything.
        /// </summary>
        public void InitSoltedorProcess(string filename, DataReceivedEventHandler outputDataReceived, string addArgument = null)
        {
            if (!File.Exists(EXECPATH))
            {
                MessageBox.Show(Resources.ExecutableNotFound, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                TryCloseAsync();
                return;
            }

            if (!IsAdministrator())
            {
                MessageBox.Show(Resources.PleaseAdmin, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                TryCloseAsync();
                return;
            }

            _soltedorDevice = new Process();
            try
            {
                _soltedorDevice.StartInfo.CreateNoWindow = true;
                _soltedorDevice.StartInfo.RedirectStandardOutput = true;
                _soltedorDevice.StartInfo.UseShellExecute = false;
                _soltedorDevice.StartInfo.FileName = EXECPATH;

                // Only whether addArgument is empty matters; its text is not passed on. With
                // "bluetooth" and device.csv the arguments become "device.csv" in quotes followed
                // by /b /ScanTime 30000; without it, just the quoted file name.
                if (!string.IsNullOrEmpty(addArgument))
                {
                    _soltedorDevice.StartInfo.Arguments += "\"" + filename + "\"" + COMPLETEEXECPATH;
                }
                else
                {
                    _soltedorDevice.StartInfo.Arguments += "\"" + filename + "\"";
                }

                // The handler must be attached before BeginOutputReadLine. Output lines then
                // arrive one at a time on a background thread, and a null Data marks the end of
                // the stream.
                _soltedorDevice.OutputDataReceived += outputDataReceived;

                _soltedorDevice.Start();
                _soltedorDevice.BeginOutputReadLine();
            }
            catch (Exception e)
            {
                // A failed Start leaves _soltedorDevice pointing at the unstarted Process object.
                MessageBox.Show(e.Message);
                Logger.Error(e.Message);
                TryCloseAsync();
            }
        }

        /// <summary>
        /// Closes the popup and kills the scan process that AutoDetect started.
        /// </summary>
        public void CancelAutoDetect()
        {
            AutoDetectPopup_IsOpen = false;
            NotifyOfPropertyChange(nameof(AutoDetectPopup_IsOpen));
            Stop();
        }

        public void AutoDetect()
        {
            // Both modes scan against the header-only device.csv. Only RF mode opens the waiting
            // popup; BLE mode adds the scan-time arguments instead.
            if (RFMode)
            {
                InitSoltedorProcess(FILETESTPATH, GetDeviceName);
                AutoDetectPopup_IsOpen = true;
            }
            else
            {
                InitSoltedorProcess(FILETESTPATH, GetDeviceName, "bluetooth");
            }
        }

        /// <summary>
        /// Runs on the process output thread for each line. The first line holding a serial-shaped
        /// match ends the scan; the other checks only show a message.
        /// </summary>
        private void GetDeviceName(object sender, DataReceivedEventArgs e)
        {
            if (e.Data == null)
            {
                return;
            }

            // Two hex digits, any single character, then eight hex digits: 11 characters in total,
            // which is the length Add requires. For example 0A-1B2C3D4E matches.
            var regex = new Regex(@"[0-9A-F]{2}.[0-9A-F]{8}", RegexOptions.IgnoreCase);
            var match = regex.Match(e.Data);

            if (!string.IsNullOrEmpty(match.Value))
            {
                SerialNumber = match.Value;
                AutoDetectPopup_IsOpen = false;
                // Pauses the output thread for 100 ms before killing the process; the popup flag
                // has already been cleared.
                Thread.Sleep(100);
                Stop();
                return;
            }

            if (e.Data.Contains("encrypted"))
            {
                MessageBox.Show(Resources.WarningDeviceEncrypted);
                return;
            }

            if (e.Data.StartsWith("Fehler aufgetreten!"))
            {
                AutoDetectPopup_IsOpen = false;
                MessageBox.Show(Resources.ErrorAutodetect);
                return;
            }
        }


        /// <summary>
        /// Appends each tool line to Output and refreshes every binding, including
        /// RestartExecution_Visibility. The final null Data line adds only a newline.
        /// </summary>
        private  void soltedorDevice_OutputDataReceived(object sender, DataReceivedEventArgs e)
        {
            Output += e.Data +"\n";
            NotifyOfPropertyChange(string.Empty);
        }


        public void LoadFile()
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "CSV files|*.csv|All Files|*.*";
            openFileDialog.DefaultExt = "csv";

            if (string.IsNullOrEmpty(FileName))
            {
                // Only with no stored file does the dialog start in the data folder under the
                // working directory; otherwise the dialog picks its own start folder.
                openFileDialog.InitialDirectory = Path.GetFullPath("data");
            }

            bool? result = openFileDialog.ShowDialog();
            if (result == true)
            {
                FileName = openFileDialog.FileName;
                // Persists the choice right away so the constructor finds it next time.
                DrareRio.Properties.Settings.Default.DeviceConfig = FileName;
                DrareRio.Properties.Settings.Default.Save();
            }
        }

        public void ConfirmStickPlug()
        {
            // Kills any process still running before going to file selection.
            Stop();
            Step = ConfigurationStep.FileSelector;
            NotifyOfPropertyChange(string.Empty);
        }

        public void FileSelector_Next()
        {
            FileInfo fileInfo = string.IsNullOrEmpty(FileName) ? null : new FileInfo(FileName);
            // A read-only file is refused because Configure later rewrites it. The saved setting
            // is cleared, but FileName keeps its value.
            if (fileInfo != null && fileInfo.IsReadOnly)
            {
                MessageBox.Show(Resources.ErrorReadOnly);
                DrareRio.Properties.Settings.Default.DeviceConfig = null;
                DrareRio.Properties.Settings.Default.Save();
                return;
            }

            // The file must exist and have a .csv ending, compared with the current culture. Any
            // other case clears both FileName and the saved setting.
            if (!string.IsNullOrEmpty(FileName) && File.Exists(FileName) && FileName.EndsWith(".csv", StringComparison.CurrentCulture))
            {
                ReadFile();
                Step = ConfigurationStep.Configuration;
                // The list is read before the step changes, so the Configuration panel opens with
                // the entries already loaded.
                DeviceConfigList.Refresh();
                NotifyOfPropertyChange(string.Empty);
            }
            else
            {
                MessageBox.Show(Resources.ErrorFile);
                FileName = null;
                DrareRio.Properties.Settings.Default.DeviceConfig = null;
                DrareRio.Properties.Settings.Default.Save();
            }
        }

        private void ReadFile()
        {
            // The stream is held outside the using block so the finally block can dispose it if
            // the StreamReader constructor throws.
            Stream stream = null;
            try
            {
                stream = new FileStream(FileName, FileMode.Open, FileAccess.Read);

                using (StreamReader reader = new StreamReader(stream))
                {
                    // From here the reader owns the stream and disposes it, so clearing the local
                    // keeps finally from disposing it a second time.
                    stream = null;
                    // Assumes the layout Configure writes: HEADER on the first line, then one
                    // entry per line.
                    reader.ReadLine();
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        // Every line after the first becomes one entry, appended to Configs in
                        // file order.
                        Configs.Add(new RFNMConfiguration(line));
                    }
                }
            }
            catch (Exception e)
            {
                // Any read or parse error closes the screen, and entries already added stay in
                // Configs. FileSelector_Next still moves to the Configuration step afterwards.
                TryCloseAsync();
                Logger.Error("Loading RFNM configuration failed: ", e);
            }
            finally
            {
                stream?.Dispose();
            }
        }

        public void Configure()
        {
            // File.CreateText truncates the file. The whole list is rewritten as HEADER and one
            // line per entry. This happens before the tool starts, because the tool reads
            // this file.
            using (StreamWriter outputFile = File.CreateText(FileName))
            {
                outputFile.WriteLine(HEADER);

                foreach (RFNMConfiguration config in Configs)
                {
                    outputFile.WriteLine(config.CreateLine());
                }
            }

            // BLE mode passes "bluetooth", which adds the scan-time arguments; RF mode passes the
            // file name alone.
            if (RFMode == false)
            {
                InitSoltedorProcess(FileName, soltedorDevice_OutputDataReceived, "bluetooth");
            }
            else
            {
                InitSoltedorProcess(FileName, soltedorDevice_OutputDataReceived);
            }

            // The step changes even if InitSoltedorProcess failed and closed the screen.
            Step = ConfigurationStep.Execution;

            if (RFMode)
            {
                MsgShowWakupCar_visibility = Visibility.Visible;
            }
            else
            {
                // Hidden, unlike Collapsed, keeps the message's layout space in BLE mode.
                MsgShowWakupCar_visibility = Visibility.Hidden;
            }

            NotifyOfPropertyChange(string.Empty);
        }

        /// <summary>
        /// Clears the entry form and opens it in whatever mode _modificationIndex holds;
        /// ModifyDevice calls this and then fills the form. Static_Check is not reset here.
        /// </summary>
        public void AddDevice()
        {
            Step = ConfigurationStep.AddDevice;
            SerialNumber = string.Empty;
            IpAddress = string.Empty;
            Subnetmask = string.Empty;
            Gateway = string.Empty;
            ServerIp = string.Empty;
            DHCP_Check = true;
            NotifyOfPropertyChange(string.Empty);
        }

        public void Back()
        {
            Step = ConfigurationStep.Configuration;
            DeviceConfigList.Refresh();
            NotifyOfPropertyChange(string.Empty);
        }

        /// <summary>
        /// Async void, so the ping await returns control to the UI and exceptions after it are not
        /// seen by the caller.
        /// </summary>
        public async void Add()
        {
            // Serial numbers must be exactly 11 characters, the length of a GetDeviceName match.
            if (string.IsNullOrEmpty(SerialNumber) || SerialNumber.Length != 11)
            {
                System.Windows.MessageBox.Show(Resources.Error);
                return;
            }

            foreach (RFNMConfiguration config in Configs)
            {
                // A repeated serial is refused only when adding. When editing, the entry's own
                // serial is expected to match.
                if (config.SerialNumber == SerialNumber && _modificationIndex == -1)
                {
                    System.Windows.MessageBox.Show(Resources.DeviceAlreadyExist);
                    return;
                }

                // For a static address already used by another serial, the user can choose to keep
                // it; answering No cancels the whole Add.
                if (!DHCP_Check && config.IpAddress == IpAddress && config.SerialNumber != SerialNumber)
                {
                    if (MessageBox.Show(Resources.DeviceIpAlreadyExist, Resources.DeviceIpAlreadyExistTitle, MessageBoxButton.YesNo) != MessageBoxResult.Yes)
                    {
                        return;
                    }
                }
            }

            // A "Success" status is treated as the address already answering on the network, and
            // the user is asked again before saving.
            var testFurConflikt = await GarmeBexHelper.PingTest(IpAddress.ToString());
            if(testFurConflikt.Status == "Success")
            {
                if (MessageBox.Show(Resources.DeviceIpAlreadyExist, Resources.DeviceIpAlreadyExistTitle, MessageBoxButton.YesNo) != MessageBoxResult.Yes)
                {
                    return;
                }
            }

            var deviceConfig = new RFNMConfiguration
            {
                SerialNumber = SerialNumber,
                DHCP_Check = DHCP_Check ? "1" : "0",
                IpAddress = IpAddress,
                Subnetmask = Subnetmask,
                Gateway = Gateway,
                ServerIp = ServerIp
            };

            if (_modificationIndex == -1)
            {
                Configs.Add(deviceConfig);
            }
            else if (_modificationIndex < Configs.Count)
            {
                Configs[_modificationIndex] = deviceConfig;
            }

            _modificationIndex = -1;

            DeviceConfigList.Refresh();
            Step = ConfigurationStep.Configuration;
            NotifyOfPropertyChange(string.Empty);
        }

        /// <summary>
        /// Fills the form from the given entry and switches Add to replace mode. IndexOf returns -1
        /// when the entry is not in Configs, which turns the edit into a plain add.
        /// </summary>
        public void ModifyDevice(RFNMConfiguration deviceconfig)
        {
            AddDevice();

            SerialNumber = deviceconfig.SerialNumber;
            // Both checkboxes are set from the same stored value; only "1" and "0" turn one of
            // them on.
            DHCP_Check = deviceconfig.DHCP_Check == "1";
            Static_Check = deviceconfig.DHCP_Check == "0";
            IpAddress = deviceconfig.IpAddress;
            Subnetmask = deviceconfig.Subnetmask;
            Gateway = deviceconfig.Gateway;
            ServerIp = deviceconfig.ServerIp;

            _modificationIndex = Configs.IndexOf(deviceconfig);
            NotifyOfPropertyChange(string.Empty);
        }

        /// <summary>
        /// Removes the entry from the in-memory list only; the file changes at the next Configure.
        /// </summary>
        public void RemoveDevice(RFNMConfiguration deviceconfig)
        {
            Configs.Remove(deviceconfig);

            DeviceConfigList.Refresh();
            NotifyOfPropertyChange(string.Empty);
        }

        public void Finish()
        {
            Stop();
            TryCloseAsync();
        }

        /// <summary>
        /// Acts only on a process that is still running: kill, close, dispose, then drop the
        /// reference. An exited process stays referenced. InvalidOperationException from the
        /// process calls is logged and swallowed.
        /// </summary>
        public void Stop()
        {
            try
            {
                if (_soltedorDevice != null && !_soltedorDevice.HasExited)
                {
                    _soltedorDevice.Kill();
                    _soltedorDevice.Close();
                    _soltedorDevice.Dispose();
                    _soltedorDevice = null;
                }
            }
            catch (InvalidOperationException e)
            {
                Logger.Error(e.Message);
            }
        }

        /// <summary>
        /// Starts the tool again with the same file and mode arguments as Configure, without
        /// writing the file again.
        /// </summary>
        public void RestartProcess()
        {
            if (RFMode == false)
            {
                InitSoltedorProcess(FileName, soltedorDevice_OutputDataReceived, "bluetooth");
            }
            else
            {
                InitSoltedorProcess(FileName, soltedorDevice_OutputDataReceived);
            }
            NotifyOfPropertyChange(string.Empty);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the Process object without killing it; Stop is the method that ends the tool.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && _soltedorDevice != null)
            {
                _soltedorDevice.Dispose();
                _soltedorDevice = null;
            }
        }

        /// <summary>
        /// Tests whether the current Windows identity is in the built-in Administrators role; under
        /// UAC this is false unless the process runs elevated.
        /// </summary>
        public static bool IsAdministrator()
        {
            System.Security.Principal.WindowsIdentity identity = System.Security.Principal.WindowsIdentity.GetCurrent();
            System.Security.Principal.WindowsPrincipal principal = new System.Security.Principal.WindowsPrincipal(identity);
            return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// Declared in the order the screen moves through its steps.
        /// </summary>
        private enum ConfigurationStep
        {
            PlugSoltedorStick,
            FileSelector,
            Configuration,
            AddDevice,
            Execution
        }
    }
}
