/*
 * Configures devices found through Bluetooth advertisements, using per-device settings loaded from
 * a CSV file. ConfigureDevicesByAdvertisement registers DeviceFound as the dongle's advertisement
 * callback and then loops. Each pass resets the event, starts listening, and blocks until
 * DeviceFound signals a suitable device or ScanTime passes, which ends the run. DeviceFound hands
 * the device and its entry to the loop through the shared FoundDevice and FoundEntry fields, then
 * sets the event. The loop connects to the device, skips it if it is encrypted, and otherwise
 * writes routing and online config through CsvProgrammer before disconnecting.
 */
using System.Collections.Generic;
using System.Threading;
using Soltedor.Communication.Bluetooth;
using Soltedor.Communication.BluetoothDongle;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Dialogs;
using SOLTEDOR.HelpFunctions.Tools;

namespace SyteNo
{
    public class BleCsvDeviceConfigurator
    {
        /// <summary>
        /// DeviceFound sets this event and the scan loop waits on it; it is reset before each new
        /// scan.
        /// </summary>
        private ManualResetEvent DeviceFoundEvent = new ManualResetEvent(false);
        /// <summary>
        /// Holds every address DeviceFound has let past its type filter, so each such device is
        /// handled at most once for the life of this instance.
        /// </summary>
        ISet<string> AlreadyFoundDevices = new SortedSet<string>();
        /// <summary>
        /// Filled at the start of ConfigureDevicesByAdvertisement and keyed by the SerialNumber
        /// column, which is compared against the advertised address string.
        /// </summary>
        IDictionary<string, DeviceConfigEntry> Entries;

        /// <summary>
        /// DeviceFound writes this field and FoundEntry before setting the event; the loop reads
        /// both only after its wait succeeds.
        /// </summary>
        BleDevice FoundDevice;
        DeviceConfigEntry FoundEntry;
        public SoltedorBluetoothDongle Dongle { get; set; }
        public DeviceConnectionFactory  ConnectionFactory { get; set; }
        public IUserMessage UserMessage { get; set; }
        public CsvProgrammer Programmer { get; set; }

        public BleCsvDeviceConfigurator(SoltedorBluetoothDongle dongle, DeviceConnectionFactory connectionFactory, IUserMessage userMessage)
        {
            UserMessage = userMessage;
            ConnectionFactory = connectionFactory;
            Dongle = dongle;
            Programmer = new CsvProgrammer(userMessage);
        }

        /// <summary>
        /// Returns null when no CSV row has this address as its SerialNumber.
        /// </summary>
        DeviceConfigEntry SearchConfigEntryFor(string str)
        {
            if (Entries.ContainsKey(str))
            {
                return Entries[str];
            }
            return null;
        }

        public void ConfigureDevicesByAdvertisement(CsvDeviceConfiguratorParameters param)
        {
            Programmer.ReadOnlyMode = param.ReadOnlyMode;
            Entries = DeviceConfigEntry.LoadCsvConfigEntries(param.Filename);
            Dongle.DeviceAdvertisementFound = DeviceFound;
            while(true)
            {
                DeviceFoundEvent.Reset();
                UserMessage.Print("Scanning for Bluetooth devices...");
                Dongle.StartListeningForAdvertisements();
                // WaitOne returns false on timeout, which ends the run. With the default ScanTime
                // of 3000 ms, three seconds without a new suitable device stop configuring.
                if(!DeviceFoundEvent.WaitOne(param.ScanTime))
                {
                    break;
                }
                // Listening stays off while this device is handled and starts again at the top of
                // the next pass.
                Dongle.StopListeningForAdvertisements();
                UserMessage.Print($"Device {FoundDevice.SoltedorAddress} found...");

                BluetoothFixedDeviceBroadcaster broadcaster = new BluetoothFixedDeviceBroadcaster(Dongle, FoundDevice);


                SOLTEDOR.Communication.NetworkLayer.IDeviceSender sender = new Soltedor.Communication.Bluetooth.BluetoothDeviceSender(Dongle, FoundDevice);
                // The searcher reaches the device through a broadcaster and sender bound to
                // FoundDevice, and ScanTime is reused as the search limit. A null result means the
                // device could not be connected.
                DeviceSearchResult search = new SoltedorDeviceSearcher(broadcaster, sender, ConnectionFactory).SearchDevice((SoltedorAddress)"01.FFFFFFFF", param.ScanTime);
                if(search == null)
                {
                    UserMessage.Print($"Device {FoundDevice.SoltedorAddress} couldn't be connected.");
                    continue;
                }
                // A Crypto value of 1 marks the device as encrypted, so it is disconnected and
                // skipped.
                if(search.Connection.Device.Routing.Crypto == 1)
                {
                    UserMessage.Print($"Device {FoundDevice.SoltedorAddress} is encrypted and can't be configured.");
                    search.Connection.Disconnect();
                    continue;
                }
                // Routing is written before the online config, and both use the same connection
                // before it is closed.
                Programmer.ReadAndUpdateRouting(search.Connection, FoundDevice.SoltedorAddress, FoundEntry);
                Programmer.ReadAndUpdateConfigOnline(search.Connection, FoundDevice.SoltedorAddress, FoundEntry);
                search.Connection.Disconnect();
                UserMessage.Print($"Device {FoundDevice.SoltedorAddress} configured.");
            }
            UserMessage.Print("Searching finished. No more devices to configure were found.");

        }

        /// <summary>
        /// Only signals devices whose address type is 98 or 102, that are not yet seen, that have a
        /// master-broadcast object id (otherwise reported as coupled), and that have a CSV entry.
        /// </summary>
        public void DeviceFound(BleDevice device)
        {
            if(device.SoltedorAddress.AddressType != 98 && device.SoltedorAddress.AddressType != 102)
            {
                return;
            }
            if(AlreadyFoundDevices.Contains((string)device.SoltedorAddress))
            {
                return;
            }
            // The address is recorded before the coupled and entry checks, so a device rejected by
            // those checks is not reconsidered later in the same run.
            AlreadyFoundDevices.Add((string)device.SoltedorAddress);
            if(!device.ObjectId.IsMasterBroadcastAddress())
            {
                UserMessage.Print($"Device {device.SoltedorAddress} found, but it is coupled.");
                return;
            }
            DeviceConfigEntry entry = SearchConfigEntryFor((string)device.SoltedorAddress);
            if(entry == null)
            {
                UserMessage.Print($"Device {device.SoltedorAddress} found, but no Data to configure.");
                return;
            }
            FoundDevice = device;
            FoundEntry = entry;
            DeviceFoundEvent.Set();
        }

    }
}
