/*
 * Searches for one advertising BLE device whose Soltedor address matches a requested one, waiting
 * at most a given number of milliseconds. The constructor sets the dongle's advertisement
 * callback. Each search resets the shared result and address, then starts listening, blocks on an
 * event that the callback signals on a match, and stops listening. It returns the matching device,
 * or null when the wait times out.
 */
using System;
using System.Threading;
using SOLTEDOR.Dialogs;
using Soltedor.Communication.BluetoothDongle;

namespace Soltedor.Communication.Bluetooth
{
    /// <summary>
    /// Finds one advertising device by its Soltedor address through the dongle's advertisement
    /// callback.
    /// </summary>
    public class BleDeviceSearch
    {
        public SoltedorBluetoothDongle Dongle { get; set; }
        BleDevice FoundDevice;
        SoltedorAddress SearchAddress;

        AutoResetEvent DeviceFoundEvent = new AutoResetEvent(false);

        public BleDeviceSearch(SoltedorBluetoothDongle dongle)
        {
            Dongle = dongle;
            Dongle.DeviceAdvertisementFound = BleDeviceFound;
        }

        public BleDevice SearchBySoltedorAddress(SoltedorAddress address, int maxSearchTime = 5000)
        {
            FoundDevice = null;
            SearchAddress = address;
            // Clears any signal left over from an earlier match, so that the wait below cannot end
            // at once with a null result.
            DeviceFoundEvent.Reset();
            Dongle.StartListeningForAdvertisements();
            // Ends either on the first match or after maxSearchTime milliseconds. In the timeout
            // case FoundDevice is still null.
            DeviceFoundEvent.WaitOne(maxSearchTime);
            Dongle.StopListeningForAdvertisements();
            return FoundDevice;
        }

        void BleDeviceFound(BleDevice device)
        {
            if(device.SoltedorAddress.Equals(SearchAddress))
            {
                FoundDevice = device;
                DeviceFoundEvent.Set();
            }
        }
    }
}
