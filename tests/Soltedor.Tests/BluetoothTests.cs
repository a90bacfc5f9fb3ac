using System;
using System.Collections.Generic;
using System.Linq;
using BgApiDriver;
using Soltedor.Communication.Bluetooth;
using Soltedor.Communication.BluetoothDongle;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// 002 and 003 as a library: the dongle found as SyteNo finds it (its port named by BLE_DONGLE_PORTS, as Mono has no
    /// WMI), through the dongle stand-in to the lock simulator started as a process. With SyteNo's tests, one at a time:
    /// each waits on its processes.
    /// </summary>
    [Collection("Lock simulator")]
    public class BluetoothTests
    {
        [Fact]
        public void Library_DeviceFoundByAddress_AllDevicesOfAWindow_CsvLine()
        {
            string dir = SyteNoTests.Folder("62.0012AB34", "66.00ABCDEF", "62.00BEEF01");
            int port = SyteNoTests.FreePort();
            using (var simulator = SyteNoTests.Simulator(dir, port))
            {
                Environment.SetEnvironmentVariable("BGAPI_RADIO_PORT", (port + 1).ToString());
                Environment.SetEnvironmentVariable("BLE_DONGLE_PORTS", "COM7");
                var dongle = SoltedorBluetoothDongle.GetFirstAvailableDongle();
                try
                {
                    // Scanned actively, as by default: a device is reported once its scan response came too.
                    var search = new BleDeviceSearch(dongle);
                    BleDevice device = search.SearchBySoltedorAddress("66.00ABCDEF");
                    Assert.Equal("66.00ABCDEF;EF-CD-AB-00-66-C0;01.FFFFFFFF;00000000000000;none;0", device.ToCsvString());
                    // An advertisement of the device found that comes after the wait does not end the next search.
                    dongle.DeviceAdvertisementFound(device);
                    Assert.Equal("62.0012AB34", search.SearchBySoltedorAddress("62.0012AB34").SoltedorAddress.ToString());

                    var seen = dongle.FindSoltedorDevices(1000).ToList();
                    Assert.Equal(new[] { "62.0012AB34 01.FFFFFFFF", "62.00BEEF01 01.00000001", "66.00ABCDEF 01.FFFFFFFF" },
                        seen.Select(d => d.SoltedorAddress + " " + d.ObjectId).OrderBy(d => d, StringComparer.Ordinal));
                }
                finally
                {
                    dongle.Close();
                }
            }
        }

        class RecordingDongle : SoltedorBluetoothDongle
        {
            public readonly List<string> Commands = new List<string>();
            public RecordingDongle() : base("COM7", false) { }
            protected override void log(string msg) => Commands.Add(msg);
            public void ProcedureCompleted(int connection) => ble_evt_attclient_procedure_completed(new ble_msg_attclient_procedure_completed_evt_t { connection = connection });
            public void ScanResponse(int packetType, byte[] data) => ble_evt_gap_scan_response(new ble_msg_gap_scan_response_evt_t { packet_type = packetType, sender = new bd_addr(), address_type = 1, data = data });
        }

        [Fact]
        public void Scanning_UsesTheScanIntervalSet()
        {
            var dongle = new RecordingDongle { ScanInterval = 0x40 };
            dongle.StartListeningForAdvertisements();
            dongle.Close();

            Assert.Contains(dongle.Commands, c => c.StartsWith("Command gap_set_scan_parameters interval 64 window 600 "));
        }

        [Fact]
        public void StoppingTheScan_WaitsForAResponseStillInProcess()
        {
            var dongle = new RecordingDongle();
            var reporting = new System.Threading.ManualResetEventSlim();
            bool reported = false;
            dongle.DeviceAdvertisementFound = device => { reporting.Set(); System.Threading.Thread.Sleep(300); reported = true; };
            dongle.StartListeningForAdvertisements();
            // The advertisement of 66.00ABCDEF, then its scan response, each 23 bytes.
            dongle.ScanResponse(0, new byte[] { 13, 0xFF, 0, 0, 0x66, 0x00, 0xAB, 0xCD, 0xEF, 0, 0, 0, 1, 0, 8, 0x09, 0, 0, 0, 0, 0, 0, 0 });
            dongle.ScanResponse(4, new byte[] { 22, 0xFF }.Concat(new byte[21]).ToArray());
            Assert.True(reporting.Wait(5000));

            var found = dongle.StopListeningForAdvertisements();
            dongle.Close();
            Assert.True(reported);
            Assert.Equal("66.00ABCDEF", found.Single().SoltedorAddress.ToString());
        }

        [Fact]
        public void Events_ForAConnectionAlreadyRemoved_AreDropped()
        {
            var dongle = new RecordingDongle();
            dongle.Close();
            dongle.ProcedureCompleted(5);
        }

        [Fact]
        public void BleDevice_EqualAddresses_OneDeviceInASet()
        {
            var devices = new HashSet<BleDevice>
            {
                new BleDevice { Address = new bd_addr { Address = new byte[] { 1, 2, 3, 4, 5, 6 } } },
                new BleDevice { Address = new bd_addr { Address = new byte[] { 1, 2, 3, 4, 5, 6 } } },
            };

            Assert.Single(devices);
        }
    }
}
