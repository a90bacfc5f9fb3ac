/*
 * Tests SyteNo end to end and some of its classes directly against the lock simulator. Running
 * starts a Mono child process, collects its standard output line by line, and passes the radio
 * port, the Bluetooth port after it and the dongle names through environment variables. Simulator
 * starts LockSimulator.exe on three consecutive ports from FreePort and waits until it reports its
 * locks. Folder builds a temporary working directory with devices.csv and a locks.csv filtered to
 * the named locks. Radio and Bluetooth combine these helpers, start SyteNo on the same port, and
 * return both outputs for the assertions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.ZalraTia;
using SyteNo;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// SyteNo's jobs as the README starts them: the lock simulator and SyteNo as processes under Mono, the radio between
    /// them through 005's RF stick classes, 015 dalbevio52, dalbevio5, 020 STKCom2Dll and the stick stand-in on UDP.
    /// Radio mode never ends: a run is stopped once SyteNo waits again after the last lock. Bluetooth mode reaches the
    /// simulated locks through 002, 003 and the dongle stand-in, on the UDP port after the radio's; the simulator's UDP
    /// side is on the one after that.
    /// </summary>
    [Collection("Lock simulator")]
    public class SyteNoTests
    {
        /// <summary>
        /// The test assembly's directory, which Running also uses to locate SyteNo.exe and
        /// LockSimulator.exe.
        /// </summary>
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

        static string Repo
        {
            get
            {
                // Walks up from Bin until a directory holding Soltedor.sln is found. If there is
                // none, dir eventually becomes null and the loop throws a NullReferenceException.
                var dir = new DirectoryInfo(Bin);
                while (!File.Exists(Path.Combine(dir.FullName, "Soltedor.sln"))) dir = dir.Parent;
                return dir.FullName;
            }
        }

        internal sealed class Running : IDisposable
        {
            readonly Process process;
            /// <summary>
            /// The output event fills this list on another thread while the test thread reads it,
            /// so every access takes the lock.
            /// </summary>
            readonly List<string> lines = new List<string>();

            /// <summary>A program of the build under Mono; the radio on the UDP port given, Bluetooth on the next, the dongles on the ports named.</summary>
            public Running(string exe, string arguments, string dir, int port, string donglePorts = "")
            {
                // Path.Combine returns an absolute exe unchanged, which is how the DrareRio test
                // starts a binary outside Bin.
                var start = new ProcessStartInfo("mono", $"\"{Path.Combine(Bin, exe)}\" {arguments}")
                {
                    WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true,
                };
                // The radio gets the given port and Bluetooth gets port + 1. With donglePorts left
                // empty, BLE_DONGLE_PORTS is set to an empty string.
                start.EnvironmentVariables["STKCOM_RADIO_PORT"] = port.ToString();
                start.EnvironmentVariables["BGAPI_RADIO_PORT"] = (port + 1).ToString();
                start.EnvironmentVariables["BLE_DONGLE_PORTS"] = donglePorts;
                process = Process.Start(start);
                // A null Data marks the end of the stream and is skipped. No lines are missed,
                // because reading only begins with BeginOutputReadLine, after the handler is
                // attached.
                process.OutputDataReceived += (s, e) => { if (e.Data != null) lock (lines) lines.Add(e.Data); };
                process.BeginOutputReadLine();
            }

            /// <summary>
            /// Lines are joined with "\n" whatever the platform, which is why every assertion on
            /// output uses "\n".
            /// </summary>
            public string Output { get { lock (lines) return string.Join("\n", lines); } }

            /// <summary>Waits until the output is complete, the process ended or a minute passed.</summary>
            public string WaitFor(Func<string, bool> complete)
            {
                var watch = Stopwatch.StartNew();
                while (!complete(Output) && !process.HasExited && watch.Elapsed.TotalSeconds < 60) Thread.Sleep(100);
                return Output;
            }

            public int ExitCode()
            {
                // A process still running after 60 seconds is killed. The following WaitForExit
                // with no timeout also waits until the redirected output has been handled, so
                // Output is complete when the exit code is read.
                if (!process.WaitForExit(60000)) process.Kill();
                process.WaitForExit();
                return process.ExitCode;
            }

            public void Dispose()
            {
                // Disposal kills anything still running, which is how radio-mode runs, which never
                // end by themselves, are stopped.
                if (!process.HasExited) process.Kill();
                process.WaitForExit();
            }
        }

        internal static Running Simulator(string dir, int port)
        {
            // The simulator gets the locks file and three consecutive ports for radio, Bluetooth
            // and plain UDP. For example, port 50000 gives 50000, 50001 and 50002, and the UDP
            // test sends to port + 2.
            var simulator = new Running("LockSimulator.exe", $"locks.csv {port} {port + 1} {port + 2}", dir, port);
            // Waits for "locks on", or at most a minute, before SyteNo or a test client is started
            // against the simulator.
            simulator.WaitFor(o => o.Contains("locks on"));
            return simulator;
        }

        internal static int FreePort()
        {
            // Binding to port 0 lets the system pick a free loopback port, which is released again
            // when the probe is disposed.
            using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0))) return ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        }

        /// <summary>A working folder with the sample CSV and a locks file holding the sample's locks that are named.</summary>
        internal static string Folder(params string[] locks)
        {
            string dir = Path.Combine(Path.GetTempPath(), "syteno-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.Copy(Path.Combine(Repo, "SyteNo", "sample", "devices.csv"), Path.Combine(dir, "devices.csv"));
            // Lines starting with "#" are dropped. The header starting with "Address" is kept,
            // along with each row that starts with a named lock. With no locks named, only the
            // header remains, as in the argument tests.
            var sample = File.ReadAllLines(Path.Combine(Repo, "stubs", "LockSimulator", "locks.csv")).Where(l => !l.StartsWith("#"));
            File.WriteAllLines(Path.Combine(dir, "locks.csv"), sample.Where(l => l.StartsWith("Address") || locks.Any(l.StartsWith)));
            return dir;
        }

        /// <summary>
        /// Escaping makes dots and brackets in the messages match literally. Regex.Matches counts
        /// occurrences that do not overlap.
        /// </summary>
        static int Count(string text, string part) => Regex.Matches(text, Regex.Escape(part)).Count;

        /// <summary>The simulator with the named locks, and SyteNo in radio mode until it waits after the last one.</summary>
        static (string syteNo, string simulator) Radio(string switches, params string[] locks)
        {
            string dir = Folder(locks);
            int port = FreePort();
            using (var simulator = Simulator(dir, port))
            using (var syteNo = new Running("SyteNo.exe", "devices.csv " + switches, dir, port))
            {
                // Waits for more wait messages than there are locks: with two locks, the wait ends
                // at the third message, after both have been handled. The simulator output is read
                // before disposal kills both processes.
                return (syteNo.WaitFor(o => Count(o, "Wait 30 Seconds for Broadcast...") > locks.Length), simulator.Output);
            }
        }

        /// <summary>The simulator with the named locks, and SyteNo in Bluetooth mode with a dongle until it ends.</summary>
        static (string syteNo, string simulator, int exitCode) Bluetooth(string switches, params string[] locks)
        {
            string dir = Folder(locks);
            int port = FreePort();
            using (var simulator = Simulator(dir, port))
            using (var syteNo = new Running("SyteNo.exe", "devices.csv /b /s 2000 " + switches, dir, port, "COM7"))
            {
                int exitCode = syteNo.ExitCode();
                return (syteNo.Output, simulator.Output, exitCode);
            }
        }

        [Theory]
        [InlineData("/h", 0, "First Parameter Filename is missing\nUsage:")]
        [InlineData("", 0, "First Parameter Filename is missing\nUsage:")]
        [InlineData("devices.csv /s abc", 255, "Error while parsing arguments:")]
        [InlineData("devices.csv more.csv", 255, "Error while parsing arguments:")]
        public void NoFileNameOrBadArguments_MessageAndHelp(string arguments, int exitCode, string start)
        {
            using (var syteNo = new Running("SyteNo.exe", arguments, Folder(), FreePort()))
            {
                Assert.Equal(exitCode, syteNo.ExitCode());
                Assert.StartsWith(start, syteNo.Output);
                Assert.Contains("/S, /ScanTime <Int32>", syteNo.Output);
            }
        }

        [Fact]
        public void DrareRiosBuild_HoldsSyteNoWhereTheRfModuleConfigurationStartsIt()
        {
            // An absolute path into the DrareRio build output, which Running keeps as it is.
            string exe = Path.Combine(Repo, "DrareRio", "bin", "Debug", "net48", "SyteNo", "SyteNo.exe");
            using (var syteNo = new Running(exe, "/h", Folder(), FreePort()))
            {
                Assert.Equal(0, syteNo.ExitCode());
                Assert.Contains("Usage: SyteNo.exe <Filename>", syteNo.Output);
            }
        }

        [Fact]
        public void HelpWithAFile_HelpOnly_ExitZero()
        {
            using (var syteNo = new Running("SyteNo.exe", "devices.csv /h", Folder(), FreePort()))
            {
                Assert.Equal(0, syteNo.ExitCode());
                Assert.StartsWith("Usage: SyteNo.exe <Filename> [/H] [/R] [/B] [/S <Int32>]", syteNo.Output);
                Assert.Contains("Path to the Csv File to import.", syteNo.Output);
            }
        }

        [Fact]
        public void Radio_TwoListedLocks_ReadPrintedWrittenAndReadBack()
        {
            var (syteNo, simulator) = Radio("", "62.0012AB34", "66.00ABCDEF");

            Assert.Contains("Device 62.0012AB34 (v2.6) found...", syteNo);
            Assert.Contains("Device 66.00ABCDEF (v2.6) found...", syteNo);
            // Each lock prints its current interface data once, so two locks give two lines.
            Assert.Equal(2, Count(syteNo, "Current Interface-Data: 10.0.0.1:47119"));
            Assert.Equal(2, Count(syteNo, "Updated routing ServerIp to 127.0.0.5:47119."));
            Assert.Contains("New Data:\nDHCP: off\nMAC: 00:00:00:00:00:00\nDevice_IP: 127.0.0.20\nDevice_Subnetmask: 255.0.0.0\nDevice_Gateway: 127.0.0.1", syteNo);
            // Empty fields keep the lock's values.
            Assert.Contains("New Data:\nDHCP: on\nMAC: 00:00:00:00:00:00\nDevice_IP: 10.0.0.66\nDevice_Subnetmask: 255.0.0.0\nDevice_Gateway: 10.0.0.254", syteNo);

            // The simulator confirms each write with a "now" line, which the read-only and
            // skipping tests expect to be absent.
            Assert.Contains("62.0012AB34: routing 1 now 127.0.0.5:47119", simulator);
            Assert.Contains("66.00ABCDEF: routing 1 now 127.0.0.5:47119", simulator);
            Assert.Contains("62.0012AB34: online config now DHCP: off, MAC: 00:00:00:00:00:00, Device_IP: 127.0.0.20, Device_Subnetmask: 255.0.0.0, Device_Gateway: 127.0.0.1", simulator);
        }

        [Fact]
        public void Radio_ReadOnlyMode_ReadsAndPrintsButWritesNothing()
        {
            var (syteNo, simulator) = Radio("/r", "62.0012AB34");

            Assert.Contains("Current Interface-Data: 10.0.0.1:47119", syteNo);
            Assert.Contains("Old Data:\nDHCP: on", syteNo);
            // One lock gives two skipped writes, one for the routing and one for the online
            // config.
            Assert.Equal(2, Count(syteNo, "Not writing because of ReadOnlyMode ..."));
            Assert.DoesNotContain(" now ", simulator);
        }

        [Fact]
        public void Radio_UnlistedLockIsOnlyRead_CoupledLockIsNotConfigured()
        {
            // 62.00C0FFEE has no row in devices.csv, while 62.00BEEF01 is the coupled lock.
            var (syteNo, simulator) = Radio("", "62.00C0FFEE", "62.00BEEF01");

            Assert.Contains("No config entry available for Device 62.00C0FFEE ...", syteNo);
            Assert.Contains("Old Data:\nDHCP: on", syteNo);
            Assert.Equal(2, Count(syteNo, "No config entry. Skipping this step."));
            // The coupled lock answers its firmware version encrypted and signed.
            Assert.Contains("Device 62.00BEEF01 (v2.6) found...\nDevice is encrypted and can't be configured.", syteNo);
            Assert.DoesNotContain(" now ", simulator);
            // No request reached the simulator in a form it refused.
            Assert.DoesNotContain("refused", simulator);
        }

        [Fact]
        public void Bluetooth_TwoListedLocks_EachConnectedConfiguredDisconnected_UntilAScanFindsNoMore()
        {
            var (syteNo, simulator, exitCode) = Bluetooth("", "62.0012AB34", "66.00ABCDEF");

            Assert.Equal(0, exitCode);
            Assert.Contains("Scanning for Bluetooth devices...\nDevice 62.0012AB34 found...\nCurrent Interface-Data: 10.0.0.1:47119", syteNo);
            Assert.Contains("Device 66.00ABCDEF configured.", syteNo);
            Assert.Equal(2, Count(syteNo, "Updated routing ServerIp to 127.0.0.5:47119."));
            Assert.Contains("New Data:\nDHCP: off\nMAC: 00:00:00:00:00:00\nDevice_IP: 127.0.0.20\nDevice_Subnetmask: 255.0.0.0\nDevice_Gateway: 127.0.0.1", syteNo);
            // The run ends with a scan that finds no further lock to configure.
            Assert.EndsWith("Scanning for Bluetooth devices...\nSearching finished. No more devices to configure were found.", syteNo);

            Assert.Contains("62.0012AB34: connected by Bluetooth\n62.0012AB34: AliveRequest from 01.FFFFFFFF", simulator);
            Assert.Contains("62.0012AB34: online config now DHCP: off, MAC: 00:00:00:00:00:00, Device_IP: 127.0.0.20", simulator);
            Assert.Contains("66.00ABCDEF: routing 1 now 127.0.0.5:47119", simulator);
            // Each of the two configured locks is disconnected exactly once.
            Assert.Equal(2, Count(simulator, "disconnected"));
        }

        [Fact]
        public void Bluetooth_ReadOnlyMode_ReadsAndPrintsButWritesNothing()
        {
            var (syteNo, simulator, exitCode) = Bluetooth("/r", "66.00ABCDEF");

            Assert.Equal(0, exitCode);
            Assert.Contains("Current Interface-Data: 10.0.0.1:47119", syteNo);
            Assert.Contains("Old Data:\nDHCP: off\nMAC: 00:00:00:00:00:00\nDevice_IP: 10.0.0.66", syteNo);
            Assert.Equal(2, Count(syteNo, "Not writing because of ReadOnlyMode ..."));
            Assert.DoesNotContain(" now ", simulator);
        }

        [Fact]
        public void Bluetooth_CoupledAndUnlistedLocks_ReportedOnceAndNotConnected()
        {
            var (syteNo, simulator, exitCode) = Bluetooth("", "62.00C0FFEE", "62.00BEEF01");

            Assert.Equal(0, exitCode);
            // Each lock is reported exactly once, even though scanning repeats until nothing is
            // left to configure.
            Assert.Equal(1, Count(syteNo, "Device 62.00C0FFEE found, but no Data to configure."));
            Assert.Equal(1, Count(syteNo, "Device 62.00BEEF01 found, but it is coupled."));
            Assert.DoesNotContain("connected", simulator);
        }

        [Fact]
        public void Bluetooth_NoDongle_ErrorThroughTheProgramsCatch_ExitMinusTwo()
        {
            string dir = Folder("62.0012AB34");
            int port = FreePort();
            using (var simulator = Simulator(dir, port))
            using (var syteNo = new Running("SyteNo.exe", "devices.csv /b", dir, port))
            {
                // The exit code is read modulo 256, so -2 arrives as 254. The output starts with
                // the program's catch message followed by the NullReferenceException text.
                Assert.Equal(254, syteNo.ExitCode());
                Assert.StartsWith("Fehler aufgetreten!\nObject reference not set to an instance of an object", syteNo.Output);
                Assert.DoesNotContain("connected", simulator.Output);
            }
        }

        class Messages : IUserMessage
        {
            /// <summary>
            /// Normal and error messages go into one list in call order, so the test can check the
            /// order of the failure reports.
            /// </summary>
            public readonly List<string> Lines = new List<string>();
            public void Print(string message) => Lines.Add(message);
            public void PrintError(string message) => Lines.Add(message);
        }

        [Fact]
        public void CsvProgrammer_LockThatDoesNotAnswer_IsReportedAndTheRunGoesOn()
        {
            // The test relies on this TestDevice not answering.
            var device = new TestDevice("62.0012AB34", false);
            var messages = new Messages();
            var programmer = new CsvProgrammer(messages);
            var entry = new DeviceConfigEntry { SerialNumber = "62.0012AB34", ServerIp = "127.0.0.5" };

            // Each step gets a fresh connection and reports a missing answer as a message instead
            // of throwing, so the second step still runs after the first has failed.
            programmer.ReadAndUpdateRouting(device.Connect(), "62.0012AB34", entry);
            programmer.ReadAndUpdateConfigOnline(device.Connect(), "62.0012AB34", entry);

            Assert.Equal(new[] { "Didn't get the routing...", "Didn't get the online config..." }, messages.Lines);
        }

        [Fact]
        public void Udp_DeviceProgrammerReadsTheCoupledLockEncrypted_APacketForNoLockGetsNoReply()
        {
            int port = FreePort();
            using (var simulator = Simulator(Folder("62.00BEEF01"), port))
            {
                var factory = new DeviceConnectionFactory(new GeneratedKeyProvider { PrivateKey = TestDevice.MasterKey });
                // port + 2 is the simulator's plain UDP side. With the 2000 ms receive timeout, a
                // request that gets no reply ends in a SocketException.
                var sender = new SimpleUdpSender("127.0.0.1", port + 2) { ReceiveTimeout = 2000 };
                // The lock's alive, asked for over a plain connection as 002's BluetoothFixedDeviceBroadcaster does.
                Func<SoltedorAddress, AliveResponse> alive = address => new DeviceProgrammer(factory.CreateConnection(DeviceConnectionFactory.CreateEncryption(
                    TestDevice.Master, new SoltedorDevice { Version = "2.6", Routing = new SoltedorRouting { Address = address } }), sender)).SendAliveRequest(address);
                // The real connection to the coupled lock is created from its alive response.
                var connection = factory.CreateConnection(TestDevice.Master, alive("62.00BEEF01"), sender);

                // SubVersion 6 is the minor part of the lock's version 2.6.
                Assert.Equal(6, new DeviceProgrammer(connection).ReadFirmwareVersion(connection.Device).SubVersion);
                var routing = (RoutingReadResponse)connection.SendDialog(new RoutingReadRequest { Index = 1 }, true);
                Assert.Equal("10.0.0.1:47119", routing.Daten.InterfaceDaten.ToString());
                // The Encrypted flag on the reply packet shows that the coupled lock answered
                // encrypted.
                Assert.True(routing.CorrespondingPacket.PacketType.HasFlag(PacketType.Encrypted));
                // The simulator logs asynchronously, so the test waits for the line showing the
                // request came from 01.00000001.
                Assert.Contains("62.00BEEF01: RoutingReadRequest from 01.00000001", simulator.WaitFor(o => o.Contains("62.00BEEF01: RoutingReadRequest from 01.00000001")));

                // 62.0012AB34 is not in this simulator's locks file, so no reply comes and the
                // receive timeout surfaces as a SocketException.
                Assert.Throws<SocketException>(() => alive("62.0012AB34"));
            }
        }

        [Fact]
        public void DeviceReport_FromTheBroadcastAndDatasetsReadByRadio_PrintedAndWrittenToItsInfoFile()
        {
            string dir = Folder("62.0012AB34");
            int port = FreePort();
            using (var simulator = Simulator(dir, port))
            {
                // Running passes the port only to child processes. Setting the variable here
                // points the in-process RFStickBroadcaster and RFStickSender at the simulator's
                // radio port.
                Environment.SetEnvironmentVariable("STKCOM_RADIO_PORT", port.ToString());
                BroadcastResponse broadcast = new RFStickBroadcaster().WaitForBroadcast(10);

                var keys = new GeneratedKeyProvider { PrivateKey = TestDevice.MasterKey };
                var device = new SoltedorDeviceExtended();
                // The shared key comes from the broadcast's destination and source addresses and
                // the lock's public key from its alive response.
                device.FillFromBroadcastResponse(broadcast, keys.GetSharedKey(broadcast.DestinationAddress, broadcast.SourceAddress, broadcast.AliveResponse.PublicKey), null, null);
                var connection = new DeviceConnectionFactory(keys).CreateConnection(DeviceConnectionFactory.CreateEncryption(broadcast.DestinationAddress, device), new RFStickSender());
                var programmer = new DeviceProgrammer(connection);
                // Each dataset is read over the same connection. The lists that are not read are
                // set by hand below, and the permission from 2030-01-01 to 2031-06-30 is checked
                // later in the printed file.
                device.FirmwareVersion = programmer.ReadFirmwareVersion(device);
                device.ProductionDataSoltedor = programmer.ReadProductionDataSoltedor(device);
                device.DeviceParameter = programmer.ReadDeviceParameter(device);
                device.DeviceDateTime = programmer.ReadDateTime(device);
                device.RtcConfig = programmer.ReadTimeZoneInfo(device);
                device.BatteryInfo = programmer.ReadBatteryInfo(device);
                device.SpecialFunctionWeeklySchedules = programmer.ReadSpecialFunctionWeekModels(device);
                device.EventCounts = programmer.ReadEventCounts(device);
                device.Events = programmer.ReadEvents(device);
                device.PermissionCounts = programmer.ReadPermissionCounts(device);
                device.SpecialDayCount = programmer.ReadSpecialDayCount(device);
                device.DailyScheduleCount = programmer.ReadDailyScheduleCount(device);
                device.WeeklyScheduleCount = programmer.ReadWeeklyScheduleCount(device);
                device.SpecialTransponders = new List<SpecialTransponderDataset>();
                device.SpecialDays = new List<VacationDataset>();
                device.Permissions = new List<PermissionDataset> { new PermissionDataset { GueltigVon = new DateTime(2030, 1, 1), GueltigBis = new DateTime(2031, 6, 30) } };
                device.DailySchedules = new List<DailyScheduleDataset>();
                device.WeeklySchedules = new List<WeeklyScheduleDataset>();
                device.OutputDeleteFile();
                device.PrintDeviceInfo();

                // The info file goes to the current directory, named after the address with the
                // dot replaced by an underscore. It is deleted before the assertions, so a failure
                // leaves nothing behind.
                string info = File.ReadAllText("INFO_62_0012AB34.txt");
                File.Delete("INFO_62_0012AB34.txt");
                Assert.Contains("# Device                            : 62.0012AB34", info);
                Assert.Contains("# Firmware Version                  : 2.6", info);
                Assert.Contains("# Crypto                            : NO", info);
                Assert.Contains("# Events[0]:", info);
                // The date is formatted with the current culture, the same way the file formats
                // it.
                Assert.Contains(" to " + new DateTime(2031, 6, 30) + " ", info);
                Assert.DoesNotContain("UTC Diff", info);
                // The lock's public key from the broadcast appears in the file as hex.
                Assert.Contains("# [" + TypConvertierungen.ByteArrayToHexString(broadcast.AliveResponse.PublicKey, false), info);
                // The events were read by radio from address 01.FFFFFFFF, as the simulator's log
                // shows.
                Assert.Contains("62.0012AB34: EventReadRequest from 01.FFFFFFFF", simulator.WaitFor(o => o.Contains("62.0012AB34: EventReadRequest from 01.FFFFFFFF")));
            }
        }
    }
}
