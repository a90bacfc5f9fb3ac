using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using NLog;
using System.Threading;
using System.IO.Ports;
using BgApiDriver;
using SOLTEDOR.Dialogs;
using SOLTEDOR.HelpFunctions.Tools;
using System.Text.RegularExpressions;

namespace Soltedor.Communication.BluetoothDongle
{
    /// <summary>
    /// Dongle driver on top of BgApi: handles stick events, collects advertising devices during a
    /// scan and manages the connections by their connection handle.
    /// </summary>
    public class SoltedorBluetoothDongle : BgApi, IDisposable
    {
        /// <summary>
        /// The NLog logger instance.
        /// </summary>
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The minimum handle in the GATT attributes section
        /// </summary>
        public const int MinimumHandle = 0x0001;

        /// <summary>
        /// The maximum handle in the GATT attributes section
        /// </summary>
        public const int MaximumHandle = 0xffff;

        /// <summary>
        /// The length of a custom UUID in bytes.
        /// </summary>
        public const int CustomUuidLength = 128 / 8;

        /// <summary>
        /// The sleep time between iteratitive loops for events in ms.
        /// </summary>
        private const int SleepTime = 1;

        /// <summary>
        /// The default scan interval for the Bluetooth scanning.
        /// </summary>
        private const int DefaultScanInterval = 0x258;

        /// <summary>
        /// The scan window equals the scan interval, so the radio listens the whole time while
        /// scanning.
        /// </summary>
        private const int DefaultScanWindow = 0x258;

        /// <summary>
        /// The default min connection interval for a new connection based on the Bluetooth standard.
        /// </summary>
        public const int DefaultConnectionIntervalMin = 6;

        /// <summary>
        /// The default max connection interval for a new connection based on the Bluetooth standard.
        /// </summary>
        public const int DefaultConnectionIntervalMax = 0x4B0;

        /// <summary>
        /// The scan interval for the Bluetooth scanning.
        /// </summary>
        public int ScanInterval { get; set; } = DefaultScanInterval;

        /// <summary>
        /// The scan window for the Bluetooth scanning.
        /// </summary>
        public int ScanWindow { get; set; } = DefaultScanWindow;

        /// <summary>
        /// Active scan of scan responses automatically or passive scanning just for Advertisements.
        /// </summary>
        public static int ActiveScanning = 1;

        /// <summary>
        /// Passed to ble_cmd_hardware_set_txpower in the constructor, so this value is the transmit
        /// power setting and not a confirmation code.
        /// </summary>
        public const byte ConfirmationByte = 0x0F;

        /// <summary>
        /// The number of advertisements received in the current scanning process.
        /// </summary>
        private int AdvertisementsCount = 0;

        /// <summary>
        /// Callback to invoke if an advertisement for a device has been received.
        /// </summary>
        public Action<BleDevice> DeviceAdvertisementFound { get; set; } = null;

        /// <summary>
        /// Flag whether a found device is notified only once per scanning process.
        /// </summary>
        public bool OnlyNotifyFoundDeviceOnce { get; set; } = true;

        /// <summary>
        /// The minimum time in ms between two notifications for the same device, 0 for no throttling.
        /// </summary>
        public int NotificationThrottlingTimeInMilliseconds { get; set; } = 0;

        /// <summary>
        /// The COM port this instance was opened on; it also prefixes every log line so several
        /// sticks can be told apart.
        /// </summary>
        public string ComPort { get; }

        /// <summary>
        /// Default constructor for the SoltedorBluetoothDongle. Connect to the first available COM port.
        /// </summary>
        private SoltedorBluetoothDongle() : this(BluetoothDongleComPortHelper.GetFirstComPortForDongle(), true) { }

        /// <summary>
        /// Flag to describe wether the the base class Api logging should still be active or not.
        /// </summary>
        private bool IsBaseLoggingActive = true;

        /// <summary>
        /// Flag to describe wether the messages from the base class api logging should be filtered or not.
        /// </summary>
        private bool IsBaseLogFilteringActive = true;

        /// <summary>
        /// Number of workers currently within an advertisement scan processing function.
        /// </summary>
        private int AdvertisementInProcess = 0;

        /// <summary>
        /// Indicator if the stick is currently listening for advertisements.
        /// </summary>
        private bool ListeningForAdvertisements = false;

        /// <summary>
        /// The connection handle if currently connected.
        /// </summary>
        private int ConnectionHandle = -1;

        /// <summary>
        /// Event that the Main thread to wait for the connection to complete.
        /// </summary>
        private AutoResetEvent ConnectEvent = new AutoResetEvent(false);

        /// <summary>
        /// A dictionary with all the SoltedorBluetoothConnections with the connection id as key.
        /// </summary>
        private IDictionary<int, SoltedorBluetoothConnection> Connections = new Dictionary<int, SoltedorBluetoothConnection>();

        /// <summary>
        /// Dictionary with all found devices.
        /// </summary>
        private IDictionary<string, BleDevice> foundDevices = new Dictionary<string, BleDevice>();

        /// <summary>
        /// Addresses already reported to DeviceAdvertisementFound in the current scan; cleared when
        /// listening starts again.
        /// </summary>
        private HashSet<string> NotifiedDevices = new HashSet<string>();

        /// <summary>
        /// Lines from the base class logger that start with one of these prefixes are dropped while
        /// filtering is on, so the debug log stays readable.
        /// </summary>
        private static System.Text.RegularExpressions.Regex MessageFilter = new Regex("^(m_rxOffset|Received:|length:|Waiting for header:)", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        /// <summary>
        /// Lock for concurrent access to the advertisements
        /// </summary>
        private object AdvertisementLock = new object();

        /// <summary>
        /// Constructor setting the port the device is plugged in.
        /// </summary>
        /// <param name="port">The COM port to connect to.</param>
        public SoltedorBluetoothDongle(string port, bool resetUsbDevice = true) : base(port)
        {
            // ComPort is set before Open because log() uses it for messages written while opening.
            ComPort = port;
            Open(resetUsbDevice);
            // The transmit power is set right after opening, so every connection and scan uses it.
            ble_cmd_hardware_set_txpower(ConfirmationByte);
        }

        /// <summary>
        /// Changes the message property to show the actual port of the dongle.
        /// </summary>
        /// <param name="msg">The message to be logged.</param>
        protected override void log(string msg)
        {
            // Check whether the logging for the base is active.
            if (IsBaseLoggingActive)
            {
                // Check whether only the wanted messages are to be logged.
                if (IsBaseLogFilteringActive)
                {
                    // Check if the message is one of the wanted messages to be logged.
                    if (!IsMessageWanted(msg)) return;
                }

                // Only reached when base logging is on and the message passed the filter, or
                // filtering is off.
                logger.Debug("Stick {0}: {1}", this.ComPort, msg);
            }
        }

        /// <summary>
        /// Checks if the logging message is wanted or not.
        /// </summary>
        /// <param name="msg">The message to be checked.</param>
        /// <returns>True if the message is not part of the default chatter.</returns>
        private bool IsMessageWanted(string msg)
        {
            // Messages matching the filter are the frame-level chatter of the base class and count
            // as unwanted.
            return !MessageFilter.IsMatch(msg);
        }

        /// <summary>
        /// Event arrives if a procedure has been completed.
        /// </summary>
        /// <param name="arg">The arguments from the procedure completed event.</param>
        protected override void ble_evt_attclient_procedure_completed(ble_msg_attclient_procedure_completed_evt_t arg)
        {
            // An event for a connection already removed (after a disconnect) is logged and dropped.
            if (!Connections.ContainsKey(arg.connection))
            {
                logger.Warn("Stick {0}: No connection for the procedure completed event. Connection: {1}", ComPort, arg.connection);
                return;
            }

            // Tells the connection that its pending GATT procedure has finished.
            var connection = Connections[arg.connection];
            connection.ProcedureCompleted();
        }

        /// <summary>
        /// Event arrives if an attribute has been found by the Api.
        /// </summary>
        /// <param name="arg">The arguments from the attribute found event.</param>
        protected override void ble_evt_attclient_find_information_found(ble_msg_attclient_find_information_found_evt_t arg)
        {
            // The tags received are in reversed order so do reverse them.
            Array.Reverse(arg.uuid);
            // The handle and the reversed UUID form one attribute entry for that connection.
            var attribute = new BleAttribute() { Handle = arg.chrhandle, Uuid = arg.uuid };

            if (!Connections.ContainsKey(arg.connection))
            {
                logger.Warn("Stick {0}: No connection to set the found attribute.", ComPort);
                return;
            }

            var connection = Connections[arg.connection];
            connection.AddAttribute(attribute);
        }

        /// <summary>
        /// Event arrives if a group has been found by the Api.
        /// </summary>
        /// <param name="arg">The arguments of the group found event.</param>
        protected override void ble_evt_attclient_group_found(ble_msg_attclient_group_found_evt_t arg)
        {
            // A copy is reversed here, so arg.uuid itself stays unchanged, unlike the in-place
            // Array.Reverse in the attribute handler.
            var uuid = arg.uuid;
            var reversed_uuid = uuid.Reverse().ToArray();
            var service = new BleService() { Uuid = reversed_uuid, Start = arg.start, End = arg.end };

            // As in the other handlers, an event for an unknown connection is logged and dropped.
            if (!Connections.ContainsKey(arg.connection))
            {
                logger.Warn("Stick {0}: No connection for the procedure completed event.", ComPort);
                return;
            }

            var connection = Connections[arg.connection];
            connection.AddService(service);
        }

        /// <summary>
        /// Event arrives if a connection status event is coming from the stick.
        /// </summary>
        /// <param name="arg">The arguments for the connection status event.</param>
        protected override void ble_evt_connection_status(ble_msg_connection_status_evt_t arg)
        {
            // The last reported handle is stored for every status event, including partial ones.
            ConnectionHandle = arg.connection;

            ConnectionFlags flags = (ConnectionFlags)arg.flags;

            logger.Debug("Stick {0}: Connection Event. Connection: {1}, Result: {2}, Flags: {3} ({4}), Interval: {5}, Latency: {6}, Timeout: {7}, Bonding: {8}",
                            ComPort, arg.connection, GetBleErrorText(arg.result), arg.flags,
                            flags, arg.conn_interval, arg.latency,
                            arg.timeout, arg.bonding);

            // Only an exact match counts; for example Connected | Encrypted | ConnectionCompleted
            // (7) does not signal ConnectEvent.
            if (flags == (ConnectionFlags.Connected | ConnectionFlags.ConnectionCompleted))
            {
                SoltedorBluetoothConnection connection = null;
                // A status event for a known handle marks it connected again instead of adding a
                // second entry.
                if (Connections.ContainsKey(arg.connection))
                {
                    connection = Connections[arg.connection];
                    connection.IsConnected = true;
                }
                else
                {
                    connection = new SoltedorBluetoothConnection(this, arg.connection);
                    Connections.Add(connection.ConnectionId, connection);
                }

                // Wakes Connect(), which waits on this event for up to its timeout.
                ConnectEvent.Set();
            }
        }

        /// <summary>
        /// Event arrives if disconnected event is coming from the stick.
        /// </summary>
        /// <param name="arg">The argument for the disconnected event.</param>
        protected override void ble_evt_connection_disconnected(ble_msg_connection_disconnected_evt_t arg)
        {
            // The base handler runs first, and the connection leaves the dictionary before it is
            // told, so callbacks from it do not see itself as active.
            base.ble_evt_connection_disconnected(arg);
            var reasontext = GetDisconnectReasonText(arg.reason);
            logger.Debug("Stick {0}: Disconnected Connection {1} with Reason: {2} ({3})", ComPort, arg.connection, arg.reason, reasontext);

            SoltedorBluetoothConnection connection = null;
            if (Connections.ContainsKey(arg.connection))
            {
                connection = Connections[arg.connection];
                Connections.Remove(arg.connection);
            }
            else
            {
                logger.Warn("Stick {0}: Disconnected Connection is not in the dictionary.", ComPort);
                return;
            }
            
            // The readable reason is passed so the connection can report why it was dropped.
            connection.DisconnectEventReceived(reasontext);
        }

        /// <summary>
        /// Returns the reason text for the disconnect reason.
        /// </summary>
        /// <param name="reason">The reason as errror code.</param>
        /// <returns>The text path for the reason.</returns>
        private static string GetDisconnectReasonText(int reason)
        {
            string reasontext = "Unknown";
            // Reason zero (Success) means the disconnect was asked for on this side.
            if (reason == (int)ble_error.Success)
            {
                reasontext = "Disconnected by local user.";
            }
            else
            {
                reasontext = GetBleErrorText(reason);
            }
            return reasontext;
        }

        /// <summary>
        /// Returns the name of a Bluetooth error or the HEX value formated.
        /// </summary>
        /// <param name="reason">The Bluetooth error code.</param>
        /// <returns>The text path for the error code.</returns>
        public static string GetBleErrorText(int reason)
        {
            // Codes that are not in ble_error give null, so they are shown as hex; for example
            // 0x213 becomes "0x0213".
            string reasontext = Enum.GetName(typeof(ble_error), reason);
            if (string.IsNullOrEmpty(reasontext))
            {
                reasontext = string.Format("0x{0:X4}", reason);
            }
            return reasontext;
        }


        /// <summary>
        /// Handles the attribute value received event.
        /// </summary>
        /// <param name="arg">Arguments of the event.</param>
        protected override void ble_evt_attclient_attribute_value(ble_msg_attclient_attribute_value_evt_t arg)
        {
            logger.Debug("Stick {0}: Attribute Value Received. connection: {1}, atthandle: {2}, result: {3}, type: {4}",
                          ComPort, arg.connection, arg.atthandle, arg.result, arg.type);
            // The lambda builds the hex dump only when debug logging is enabled.
            logger.Debug(() => "Stick " + ComPort + ": value: " + System.BitConverter.ToString(arg.value));
            // Values can arrive for a handle that has already been disconnected and removed; these
            // are dropped.
            if (!Connections.ContainsKey(arg.connection))
            {
                logger.Debug("Stick {0}: Ignored Event, because currently not connected.", ComPort);
                return;
            }
            else
            {
                var connection = Connections[arg.connection];
                connection.OnAttributeValueReceived(arg);
            }
        }

        /// <summary>
        /// Looks for any advertisement resulting in adding it to the foundDevices dictionary.
        /// </summary>
        /// <param name="arg"></param>
        protected override void ble_evt_gap_scan_response(ble_msg_gap_scan_response_evt_t arg)
        {
            // Parsing runs on a thread-pool thread so the stick's event loop is not blocked;
            // because of this, several responses may be processed at the same time.
            ThreadPool.QueueUserWorkItem(state =>
            {
                Interlocked.Increment(ref AdvertisementInProcess);
                try { ProcessScanResponse(arg); }
                finally { Interlocked.Decrement(ref AdvertisementInProcess); }
            });
        }

         /// <summary>
        /// Looks for any advertisement resulting in adding it to the foundDevices dictionary.
        /// </summary>
        /// <param name="arg"></param>
        private void ProcessScanResponse(ble_msg_gap_scan_response_evt_t arg)
        {
            // The base handler runs on the worker thread, not on the event thread.
            base.ble_evt_gap_scan_response(arg);
            
            // Responses queued just before listening stopped still arrive here and are dropped.
            if (!ListeningForAdvertisements)
            {
                logger.Debug("Stick {0}: Currently not listening, ignoring advertisement.", ComPort);
                return;
            }

            // Just for Tracking purpose
            AdvertisementsCount++;

            // Null or empty payloads carry nothing to parse.
            if (arg.data == null || arg.data.Length <= 0)
            {
                logger.Debug("Stick {0}: Ignore Advertisement. No Data.", ComPort);
                return;
            }
            // Only payloads of 23 or 31 (0x1F) bytes are accepted; other lengths are not parsed.
            if (arg.data.Length != 23 && arg.data.Length != 0x1F)
            {
                logger.Debug("Stick {0}: Ignore Advertisement/ScanResponse. Wrong Data Length: {1}.", ComPort, arg.data.Length);
                return;
            }

            // The dotted hex address is the key that joins advertisement and scan response of one
            // device.
            string addressString = TypConvertierungen.ByteArrayToHexString(arg.sender.Address, true, '.');
            logger.Debug("Stick {0}: ScanResponse - Address: {1}, AddressType: {2}, RSSI: {3}dBm, Packet Type: {4}",
                            ComPort, addressString, arg.address_type, arg.rssi, (BlePacketType)arg.packet_type);
            logger.Debug(() => "Stick " + ComPort + ": Data: " + TypConvertierungen.ByteArrayToHexString(arg.data, true, '.'));

            // Splits the payload into AD structures keyed by their type byte.
            var adData = BleAdvertisementData.CreateAdvertisementDataFromBytes(arg.data);

            // Devices without manufacturer specific data are never added to foundDevices.
            if (adData.DataTags.ContainsKey(BleDataType.ManufacturerSpecificData))
            {
                BleDevice device = null;

                // Workers run in parallel, so the check-and-add for the device must be atomic.
                lock (AdvertisementLock)
                {
                    if (!foundDevices.ContainsKey(addressString))
                    {
                        // A new device starts with placeholder identifiers until an advertisement
                        // fills them in.
                        device = new BleDevice()
                        {
                            Address = arg.sender,
                            AddressType = arg.address_type,
                            ObjectId = new SoltedorAddress("01", "FFFFFFFF"),
                            SoltedorAddress = new SoltedorAddress()
                        };
                        foundDevices.Add(addressString, device);
                    }
                    else
                    {
                        device = foundDevices[addressString];
                    }
                }

                // RSSI is added outside the lock, so workers for the same device can add at the
                // same time.
                device.RSSI.Add(arg.rssi);

                #region CONNECTION INTERVAL RANGE

                if (adData.DataTags.ContainsKey(BleDataType.SlaveConnectionIntervalRange))
                {
                    var connectionRangeData = adData.DataTags[BleDataType.SlaveConnectionIntervalRange];
                    // The range needs two little-endian UInt16 values, min at offset 0 and max at
                    // offset 2, so 4 bytes at least.
                    if (connectionRangeData != null && connectionRangeData.Length >= 4)
                    {
                        device.ConnectionIntervalMin = System.BitConverter.ToUInt16(connectionRangeData, 0);
                        device.ConnectionIntervalMax = System.BitConverter.ToUInt16(connectionRangeData, 2);
                    }
                    else
                    {
                        logger.Debug("Stick {0}: Ignore Connection Interval Range. Wrong Data Length.", ComPort);
                    }
                }

                #endregion

                var manufacturerData = adData.DataTags[BleDataType.ManufacturerSpecificData];

                // Advertisements and scan responses carry different manufacturer layouts and fill
                // different fields.
                if (arg.packet_type == (byte)BlePacketType.Connectable)
                {
                    ParseAdvertisementDataAndFillDevice(device, manufacturerData);
                    logger.Debug("Stick {0}: Parsed SOLTEDOR Address: {1} and Object Id: {2}", ComPort, device.SoltedorAddress, device.ObjectId);
                }
                else if (arg.packet_type == (byte)BlePacketType.ScanResponse)
                {
                    ParseManufacturerDataAndFillDevice(device, manufacturerData);
                }
                else
                {
                    logger.Debug("Stick {0}: ManufacturerData not processed. Type is {1} and Length is {2}.", ComPort, (BlePacketType)arg.packet_type, manufacturerData.Length);
                }

                // Runs after every packet; the callback method decides whether the device is
                // complete and due.
                this.NotifiyDeviceAdvertisementFoundCallback(device);
            }
        }

        /// <summary>
        /// Processes the data and fills the device object with all available data.
        /// </summary>
        /// <param name="device">The device object to fill.</param>
        /// <param name="data">The data received.</param>
        private static void ParseManufacturerDataAndFillDevice(BleDevice device, byte[] data)
        {
            // Only the lengths 21 and 24 are known; any other length leaves the device unchanged
            // and ScanResponseReceived false.
            if (data.Length == 21)
            {
                var manufacturerData = SoltedorScanResponseShortManufacturerData.CreateFromBytes(data);
                logger.Debug(() => "ScanResponseData: " + manufacturerData.ToString());

                device.CpuId = manufacturerData.CpuId;
                device.WakeupCardUid = manufacturerData.WakeupCardUid;
                device.ScanResponseReceived = true;
            }
            else if (data.Length == 24)
            {
                var manufacturerData = SoltedorScanResponseLongManufacturerData.CreateFromBytes(data);

                device.CpuId = manufacturerData.CpuId;
                device.ScanResponseReceived = true;
            }
        }

        /// <summary>
        /// Processes the data and fills the device object with all available data.
        /// </summary>
        /// <param name="device">The device object to fill.</param>
        /// <param name="data">The data received.</param>
        private static void ParseAdvertisementDataAndFillDevice(BleDevice device, byte[] data)
        {
            // Only the lengths 12 and 26 are known; any other length leaves AdvertisementReceived
            // false.
            if (data.Length == 12)
            {
                var manufacturerData = SoltedorAdvertisementShortManufacturerData.CreateFromBytes(data);
                logger.Debug(() => "AdvertisementData: " + manufacturerData.ToString());

                // All-zero identifiers do not overwrite values seen before, so an empty packet
                // never wipes them.
                if ((string)manufacturerData.TypeSerial != "00.00000000") device.SoltedorAddress = manufacturerData.TypeSerial;
                if ((string)manufacturerData.ObjectId != "01.00000000") device.ObjectId = manufacturerData.ObjectId;
                device.AdvertisementReceived = true;
            }
            else if (data.Length == 26)
            {
                // The long form also carries the wake-up card, the feature unlock and the firmware
                // revision.
                var manufacturerData = SoltedorAdvertisementLongManufacturerData.CreateFromBytes(data);

                if ((string)manufacturerData.TypeSerial != "00.00000000") device.SoltedorAddress = manufacturerData.TypeSerial;
                if ((string)manufacturerData.ObjectId != "01.00000000") device.ObjectId = manufacturerData.ObjectId;

                device.WakeupCardUid = manufacturerData.WakeupCardUid;
                device.FeatureUnlock = manufacturerData.FeatureUnlock;
                device.FirmwareRevision = manufacturerData.FirmwareRevision;

                device.AdvertisementReceived = true;
            }
        }

        /// <summary>
        /// Invokes the callback if existing.
        /// </summary>
        /// <param name="device">The device that was found.</param>
        private void NotifiyDeviceAdvertisementFoundCallback(BleDevice device)
        {
            // Devices still processed after listening has stopped are not reported.
            if (DeviceAdvertisementFound == null || !ListeningForAdvertisements) return;
            // Devices whose address type is still 0 have not been identified yet, so they are
            // skipped.
            if (device.SoltedorAddress.AddressType == 0) return;// For now go only on soltedor devices.
                                                
            // With active scanning, a device is reported only after both its advertisement and its
            // scan response have been parsed.
            if (ActiveScanning == 1)
            {// Only ready and complete devices for ActiveScanning.
                if (!device.ScanResponseReceived || !device.AdvertisementReceived)
                {
                    return;
                }
            }

            // Check if this device has already been notified with the same value repeatedly or too frequently.
            if (NotificationThrottlingTimeInMilliseconds > 0 && device.LastNotified != null )
            {
                // DateTime.Now is local time, so a clock change can lengthen or skip a throttle
                // period.
                var diff = DateTime.Now.Subtract(device.LastNotified.Value);
                if (diff.TotalMilliseconds < NotificationThrottlingTimeInMilliseconds) return;
            }

            // Checked and marked under the lock, as scan responses are processed on several
            // thread-pool workers at once.
            lock (AdvertisementLock)
            {
                // Check if the flag is set not to resend the same device multiple times.
                var alreadyNotified = NotifiedDevices.Contains(device.AddressString);
                // With OnlyNotifyFoundDeviceOnce off, a device is reported again on each later packet,
                // limited only by throttling.
                if (OnlyNotifyFoundDeviceOnce && alreadyNotified) return;

                // The device has to be in the way so notify the callback.
                device.LastNotified = DateTime.Now;

                // The timestamp and the set are updated before the callback, so a slow callback still
                // counts as notified.
                if (!NotifiedDevices.Contains(device.AddressString))
                    NotifiedDevices.Add(device.AddressString);
            }

            // The callback runs on a thread-pool thread, not on the caller's thread.
            DeviceAdvertisementFound(device);
        }

        /// <summary>
        /// Finds all domotic devices.
        /// </summary>
        /// <param name="timeout">The timeout in ms for the search.</param>
        /// <returns>An IEnumerable of all SOLTEDOR BleDevices.</returns>
        public IEnumerable<BleDevice> FindSoltedorDevices(int timeout = 3000)
        {
            // Blocks the caller for about the timeout, measured by the clock and not by the number
            // of 1 ms sleeps, which timer resolution can make much longer.
            StartListeningForAdvertisements();

            // Wait until the time to find others has run out.
            for (var waited = Stopwatch.StartNew(); waited.ElapsedMilliseconds < timeout; )
            {
                Thread.Sleep(SleepTime);
            }

            // Stopping returns the collected list, or nothing if the stick refuses to end the
            // procedure.
            return StopListeningForAdvertisements();
        }

        /// <summary>
        /// Stops listening for advertisements and returns the list of found devices.
        /// </summary>
        /// <returns>List of found devices until calling of this function.</returns>
        public IEnumerable<BleDevice> StopListeningForAdvertisements()
        {
            logger.Debug("Stick {0}: Stopping Listening...", ComPort);
            // Cleared first so workers stop reporting; then waits up to 1 s for running ones.
            ListeningForAdvertisements = false;

            // Wait until other processes are finished (max 1 s)
            for (var waited = Stopwatch.StartNew(); waited.ElapsedMilliseconds < 1000; )
            {
                Thread.Sleep(SleepTime);
                if (AdvertisementInProcess == 0) break;
            }

            // void the other gap procedures first.
            var rspEndProcedure = ble_cmd_gap_end_procedure();
            // The result is read after casting to BgApiEventResponse.
            logger.Debug("Stick {0}: StopListeningForAdvertisements - Result: {1}", ComPort, GetBleErrorText(((BgApiEventResponse)rspEndProcedure).result));
            
            // Devices are returned only when the stick confirmed the end of discovery.
            if (((BgApiEventResponse)rspEndProcedure).result == (byte)ble_error.Success)
            {
                // Return the copy of the found devices.
                return new List<BleDevice>(foundDevices.Values);
            }
            else
            {// Not yet ready, so better do not give any feedback.
                return Enumerable.Empty<BleDevice>();
            }
        }

        /// <summary>
        /// Sets the stick into advertisement mode to collect information on available devices SOLTEDOR/Connection.
        /// </summary>
        public void StartListeningForAdvertisements()
        {
            // Old results and notifications are cleared before listening resumes, so each scan
            // starts empty.
            foundDevices.Clear();
            NotifiedDevices.Clear();
            // The flag is set before discovery starts, so the first responses are not dropped.
            ListeningForAdvertisements = true;

            // Debug only
            AdvertisementsCount = 0;

            // void the other gap procedures first.
            var rspEndProcedure = ble_cmd_gap_end_procedure();
            var rspStatus = ble_cmd_connection_get_status(0);
            // The interval comes from ScanInterval, the window from ScanWindow.
            var rspScanParams = ble_cmd_gap_set_scan_parameters(ScanInterval, ScanWindow, ActiveScanning);
            var rspGapDiscover = ble_cmd_gap_discover(1 /* Observation Procedure */);
        }

        /// <summary>
        /// 16-bit UUIDs are kept little-endian, for example 0x2800 as { 0x00, 0x28 }.
        /// </summary>
        public static byte[] PrimaryServiceUuid = new byte[] { 0x00, 0x28 };

        public static byte[] DtsServiceUuid = new byte[] { 0x0A, 0xDF, 0xC2, 0x03, 0xF6, 0x27, 0x4A, 0xAE, 0xB3, 0xBF, 0xC2, 0x1E, 0xBF, 0xAD, 0xBF, 0xA7 };

        /// <summary>
        /// Unlike PrimaryServiceUuid, this 16-bit UUID is big-endian, matching the reversed order
        /// used by the event handlers.
        /// </summary>
        public static byte[] ClientCharacteristicConfigurationUuid = new byte[] { 0x29, 0x02 };

        public static byte[] CollectorCharacteristicUuid = new byte[] { 0xCF, 0x05, 0x89, 0x4C, 0x26, 0x33, 0x4D, 0x1C, 0x90, 0x3B, 0xB6, 0x29, 0x35, 0xF7, 0x8F, 0x84 };

        public static byte[] SensorCharacteristicUuid = new byte[] { 0x67, 0xC8, 0xF7, 0xDA, 0x28, 0xA8, 0x44, 0x47, 0x88, 0xFE, 0x9B, 0x83, 0x05, 0x86, 0xF0, 0x4B };

        /// <summary>
        /// Writing 0x0001 little-endian to the client configuration descriptor turns notifications
        /// on.
        /// </summary>
        public static byte[] ClientCharacteristicConfigurationNotify = new byte[] { 0x01, 0x00 };

        /// <summary>
        /// Outer attempts in ConnectSoltedorDevice; each one runs ConnectBleDevice with 5 tries of
        /// its own, so up to 15 direct connects.
        /// </summary>
        public static int ConnectingRetries = 3;

        public static int DisconnectRetries = 3;

        /// <summary>
        /// Closes the connection to the dongle.
        /// </summary>
        public override void Close()
        {
            base.Close();
        }

        /// <summary>
        /// Connects to a specific SOLTEDOR device only.
        /// </summary>
        /// <param name="device">The device that should be connected to.</param>
        /// <returns></returns>
        public SoltedorBluetoothConnection ConnectSoltedorDevice(BleDevice device)
        {
            // A device already connected on this stick is reused instead of connecting twice.
            var existingConnection = Connections.Values.Where(c => ArrayHelper.ArraysAreEqual(c.Device.Address.Address, device.Address.Address)).FirstOrDefault();
            if (existingConnection != null && existingConnection.IsConnected)
            {
                logger.Debug("Stick {0}: Reused existing connection.", ComPort);
                return existingConnection;
            }

            for (int i = 0; i < ConnectingRetries; i++)
            {
                try
                {
                    var connection = ConnectBleDevice(device);
                    connection.InitializeConnection(device);
                    return connection;
                }
                catch (System.TimeoutException e)
                {
                    logger.Warn("Stick " + ComPort + ": Error while connecting. Retrying.", e);
                    //retry
                }
            }
            throw new BleConnectionInitializationFailedException("ConnectToSoltedorDevice tried several times to connect, but timed out.");
        }

        /// <summary>
        /// Connects to a device.
        /// </summary>
        /// <param name="device">The device that should be connected to.</param>
        /// <returns></returns>
        public SoltedorBluetoothConnection ConnectBleDevice(BleDevice device)
        {
            // Fixed 5 tries; each waits up to 2 s for the event and 100 ms more for the state to
            // settle.
            for (int i = 0; i < 5; i++)
            {

                try
                {
                    var connection = Connect(device);

                    Thread.Sleep(100);

                    if (connection.IsConnected)
                    {
                        return connection;
                    }
                }
                catch (TimeoutException e)
                {
                    logger.Warn("Stick " + ComPort + ": Catched Timeout Exception. Retrying.", e);
                }

                logger.Debug("Stick {0}: Retry to connect Number {1}", ComPort, i + 1);
            }

            throw new BleConnectionEstablishmentFailedException("ConnectToDevice tried several times to connect, but timed out.");

        }

        /// <summary>
        /// Connect directly to the device collecting it from the address and address type.
        /// </summary>
        /// <param name="device">The device used to connect.</param>
        /// <param name="waitTimeout">The timeout to wait for the connection in ms.</param>
        /// <param name="connectionIntervalMin">The smallest possible interval for connecting the device.</param>
        /// <param name="connectionIntervalMax">The larges possible interval for connecting the device.</param>
        /// <returns>The connection if it is made within the timeout.</returns>
        private SoltedorBluetoothConnection Connect(BleDevice device, int waitTimeout = 2000,
                                        int connectionIntervalMin = DefaultConnectionIntervalMin,
                                        int connectionIntervalMax = DefaultConnectionIntervalMax)
        {
            // Resetting first drops a signal left over from an earlier connect, so the wait below
            // only counts this attempt.
            ConnectEvent.Reset();

            // The device's advertised range is used only when both bounds are non-zero.
            if (device.ConnectionIntervalMin > 0 && device.ConnectionIntervalMax > 0)
            {
                connectionIntervalMin = device.ConnectionIntervalMin;
                connectionIntervalMax = device.ConnectionIntervalMax;
            }

            logger.Debug("Stick {0}: Connecting with Connection Interval {1} - {2}", ComPort, connectionIntervalMin, connectionIntervalMax);

            int latency = 0;
            // For example, max 0x4B0 (1200) with latency 0 gives 1200*1.25*2 = 3000, plus 100,
            // divided by 10 = 310, i.e. 3.1 s.
            int timeoutInIntervals = CalculateSupervisionTimeoutIn10Ms(connectionIntervalMax, latency);

            var rsp = ble_cmd_gap_connect_direct(device.Address, device.AddressType, connectionIntervalMin, connectionIntervalMax, timeoutInIntervals, latency);

            string resultText = GetBleErrorText(rsp.result);
            logger.Debug("Stick {0}: Connecting with Handle {1} Result: {2}", ComPort, rsp.connection_handle, resultText);

            // On timeout the pending connect is cancelled, so the stick can accept the next
            // command.
            if (!ConnectEvent.WaitOne(waitTimeout))
            {
                var rspEndProcedure = ble_cmd_gap_end_procedure();
                if (rspEndProcedure.result != (byte)ble_error.Success)
                {
                    logger.Warn("Stick {0}: Cancelling Connection Attempt failed with result {1}.", ComPort, rspEndProcedure.result);
                }

                throw new TimeoutException(string.Format("The maximum wait time of {0} has run out.", waitTimeout));
            }

            // The status handler added this handle before setting the event, so the lookup finds
            // it.
            var connection = Connections[rsp.connection_handle];
            connection.ConnectionIntervalMin = connectionIntervalMin;
            connection.ConnectionIntervalMax = connectionIntervalMax;
            connection.Latency = latency;

            return connection;
        }

        /// <summary>
        /// Calculates the supervision time out in 10 ms from the maximum connection interval and the latency.
        /// </summary>
        /// <param name="connectionIntervalMax">The maximum connection interval.</param>
        /// <param name="latency">The latency to calculate the timeout.</param>
        /// <returns>The supervision timeout in 10 ms.</returns>
        public static int CalculateSupervisionTimeoutIn10Ms(int connectionIntervalMax, int latency)
        {
            int minimumTimeout = 0;
            var desiredTimeoutIn10ms = ((1 + latency) * (connectionIntervalMax * 1.25)) * 2;
            // Twice the interval in ms times (1+latency), plus 100 ms headroom, in 10 ms units;
            // minimumTimeout 0 makes the first branch always win for positive intervals.
            int timeoutIn10ms = (minimumTimeout * 10) < desiredTimeoutIn10ms ? (int)Math.Round(desiredTimeoutIn10ms + 100) / 10 : minimumTimeout;
            return timeoutIn10ms;
        }

        /// <summary>
        /// Gets the first available dongle.
        /// </summary>
        /// <returns>The first BluetoothDongle that can be found null if not dongle could be aquired.</returns>
        public static SoltedorBluetoothDongle GetFirstAvailableDongle(bool resetUsbDevice = true)
        {
            var ports = BluetoothDongleComPortHelper.GetComPortsForDongles();

            foreach (string port in ports)
            {
                try
                {
                    // Only UnauthorizedAccessException, such as a port already in use, skips to
                    // the next port; other errors propagate.
                    var dongle = new SoltedorBluetoothDongle(port, resetUsbDevice);
                    // The hello command checks that the port answers as a stick before it is
                    // returned.
                    dongle.ble_cmd_system_hello();
                    return dongle;
                }
                catch (UnauthorizedAccessException e)
                {
                    logger.Debug("Skipping dongle on Port " + port + ", because of exception.", e);
                }
            }

            return null;
        }

        /// <summary>
        /// Hides the base method only for logging, so calls through a BgApi reference skip the log
        /// line.
        /// </summary>
        public ble_msg_attclient_write_command_rsp_t ble_cmd_attclient_write_command(int connection, int atthandle, byte[] data)
        {
            var ret = base.ble_cmd_attclient_write_command(connection, atthandle, data);

            if (ret == null) return null;

            logger.Debug("Stick {0}: Attribute {1} written. Connection: {2}, Result: {3}", ComPort, atthandle, connection, ret.result);
            return ret;
        }

        /// <summary>
        /// Try to disconnect all connections connected with the dongle.
        /// </summary>
        public void DisconnectAllConnections()
        {
            // The list is copied first because Disconnect can remove entries from the dictionary.
            var connectedConnections = Connections.Values.Where(c => c.IsConnected).ToList();
            foreach (var con in connectedConnections)
            {
                if (con.IsConnected) con.Disconnect();
            }
        }

        #region IDisposable Support

        private bool disposedValue = false; // To detect redundant calls

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Close();
                    ConnectEvent.Dispose();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
