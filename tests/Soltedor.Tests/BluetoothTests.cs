using System;
using System.Linq;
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
                    BleDevice device = new BleDeviceSearch(dongle).SearchBySoltedorAddress("66.00ABCDEF");
                    Assert.Equal("66.00ABCDEF;EF-CD-AB-00-66-C0;01.FFFFFFFF;00000000000000;none;0", device.ToCsvString());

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
    }
}
