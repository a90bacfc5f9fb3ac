/*
 * Finds the serial ports of attached BLE dongles by looking up, through WMI, the devices whose ID
 * matches a fixed USB pattern. Where WMI throws NotImplementedException, the ports come from an
 * environment variable instead.
 */
using System.Collections.Generic;
using System.Linq;
using System.Management;

using SOLTEDOR.HelpFunctions.Tools;

namespace Soltedor.Communication.BluetoothDongle
{
    public static class BluetoothDongleComPortHelper
    {
        private const string BleDongleDevicePath = @"USB\\VID_2458&PID_0001\\%";

        public static IEnumerable<ManagementObject> GetUsbBle112Dongles()
        {
            return SOLTEDOR.HelpFunctions.Tools.ComPortHelper.GetComPortsByDeviceId(BleDongleDevicePath);
        }

        public static string GetFirstComPortForDongle()
        {
            // First throws InvalidOperationException when no matching dongle is found.
            var firstObject = GetUsbBle112Dongles().First();
            string comport = SOLTEDOR.HelpFunctions.Tools.ComPortHelper.GetComPortFromManagementObject(firstObject);

            return comport;
        }

        public static IEnumerable<string> GetComPortsForDongles()
        {
            // Because this method is an iterator, the lookup and its fallback run only when
            // enumeration starts.
            IEnumerable<ManagementObject> dongles = Enumerable.Empty<ManagementObject>();
            string portsWithoutWmi = "";
            try
            {
                dongles = GetUsbBle112Dongles();
            }
            catch (System.NotImplementedException)
            {
                // Mono has no WMI: there the dongles' ports are the ones the setting BLE_DONGLE_PORTS names, ';' between.
                portsWithoutWmi = System.Environment.GetEnvironmentVariable("BLE_DONGLE_PORTS") ?? "";
            }
            // Empty entries are skipped, so 'COM3;;COM4' yields COM3 and COM4, and these come
            // before any ports found through WMI.
            foreach (var port in portsWithoutWmi.Split(';').Where(p => p.Length > 0))
            {
                yield return port;
            }
            foreach (var mo in dongles)
            {
                string comport = SOLTEDOR.HelpFunctions.Tools.ComPortHelper.GetComPortFromManagementObject(mo);
                // Devices without a port name are left out.
                if (string.IsNullOrEmpty(comport) == false)
                {
                    yield return comport;
                }
            }
        }


    }

}
