using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using BgApiDriver;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
namespace Soltedor.Communication.BluetoothDongle
{
    /// <summary>
    /// Represents a connection to a Bluetooth enabled device.
    /// </summary>
    public class SoltedorBluetoothConnection : IDisposable
    {
        private readonly static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        private SoltedorBluetoothDongle Dongle;
        private int ConnectionHandle;
        /// <summary>
        /// The connection id of the connection.
        /// </summary>
        public int ConnectionId => ConnectionHandle;
        /// <summary>
        /// The Bluetooth Device of this connection.
        /// </summary>
        public BleDevice Device { get; set; }
        /// <summary>
        /// The ConnectionIntervalMin at connection establishment.
        /// </summary>
        public int ConnectionIntervalMin { get; set; }
        /// <summary>
        /// The ConnectionIntervalMax at connection establishment.
        /// </summary>
        public int ConnectionIntervalMax { get; set; }
        /// <summary>
        /// The latency at connection establishment.
        /// </summary>
        public int Latency { get; set; }
        /// <summary>
        /// True, if the device is still connected.
        /// </summary>
        public bool IsConnected { get; set; } = true;
        private IList<BleAttribute> Attributes = new List<BleAttribute>();
        private IList<BleService> BluetoothServices = new List<BleService>();

        private AutoResetEvent ProcedureCompleteEvent = new AutoResetEvent(false);
        private ManualResetEvent ReceiveAcknowledgementEvent = new ManualResetEvent(false);
        private AutoResetEvent RequestReceivedEvent = new AutoResetEvent(false);
        private AutoResetEvent AcknowledgedRequestEvent = new AutoResetEvent(false);
        private ManualResetEvent ResponseReceivedEvent = new ManualResetEvent(false);
        private AutoResetEvent DisconnectEvent = new AutoResetEvent(false);
        #region Soltedor Tunneling Service Variables
        private BleService DtsService = null;
        private BleAttribute CharacteristicCollector = null;
        private BleAttribute CharacteristicSensor = null;
        private BlePacketCollector PacketCollector = new BlePacketCollector();

        private SoltedorPacket LastReceivedResponsePacket = null;
        private SoltedorPacket LastReceivedRequestPacket = null;
        private byte LastDtsStatus = 0x0F;
        #endregion

        #region Constructor/Init
        /// <summary>
        /// Creates a new BluetoothConnection with a BluetoothDongle and a ConnectionId.
        /// </summary>
        /// <param name="dongle">The pointer to the Dongle.</param>
        /// <param name="connectionId">The ConnectionId of the connection.</param>
        public SoltedorBluetoothConnection(SoltedorBluetoothDongle dongle, int connectionId)
        {
            this.Dongle = dongle;
            this.ConnectionHandle = connectionId;
        }
        /// <summary>
        /// Method that is called to signal, that the disconnect procedure has been completed.
        /// </summary>
        /// <param name="reasonText">The reason for disconnect.</param>
        public void DisconnectEventReceived(string reasonText)
        {
            // The handle is set to -1 after disconnect, so later commands on this object use an
            // invalid connection.
            IsConnected = false;
            ConnectionHandle = -1;
            CharacteristicCollector = null;
            CharacteristicSensor = null;
            // Wakes Disconnect, which then checks IsConnected to confirm the link is closed.
            DisconnectEvent.Set();
        }
        /// <summary>
        /// Method that is called to signal, that the running async procedure has completed.
        /// </summary>
        public void ProcedureCompleted()
        {
            ProcedureCompleteEvent.Set();
        }
        /// <summary>
        /// Waits until the async procedure has completed, or else a TimeoutException is thrown.
        /// </summary>
        /// <param name="maxWaitTime">The maximum expected procedure duration. Default is 1000 ms.</param>
        private void WaitForCompletion(int maxWaitTime = 1000)
        {
            // Auto-reset: each ProcedureCompleted releases one wait. A completion signalled with
            // no waiter stays set and ends the next wait at once.
            if (!ProcedureCompleteEvent.WaitOne(maxWaitTime))
                throw new TimeoutException($"The maximum wait time of {maxWaitTime} has run out.");
        }

        /// <summary>
        /// Finds all Services, including those without predefined UUIDs.
        /// </summary>
        /// <remarks>Throws a timeout exception, if the maximum expected procedure duration ran out.</remarks>
        private IEnumerable<BleService> FindServiceInformations()
        {
            BluetoothServices.Clear();
            int start = SoltedorBluetoothDongle.MinimumHandle;
            int end = SoltedorBluetoothDongle.MaximumHandle;
            // Searches the whole handle range 0x0001..0xFFFF; services arrive via AddService, and
            // the result is ready only after ProcedureCompleted signals the event.
            var result = Dongle.ble_cmd_attclient_read_by_group_type(ConnectionHandle, start, end, SoltedorBluetoothDongle.PrimaryServiceUuid);
            logger.Debug("FindServiceInformations started. Result: {0}",SoltedorBluetoothDongle.GetBleErrorText(result.result));
            WaitForCompletion();
            return this.BluetoothServices;
        }

        /// <summary>
        /// Finds Handles of all attributes.
        /// </summary>
        /// <remarks>Throws a timeout exception, if the maximum expected procedure duration ran out.</remarks>
        private IEnumerable<BleAttribute> FindAttributeHandles()
        {
            Attributes.Clear();
            int start = SoltedorBluetoothDongle.MinimumHandle;
            int end = SoltedorBluetoothDongle.MaximumHandle;
            // When the tunnelling service was found, discovery is limited to its handle range so
            // attribute UUIDs are matched only inside that service.
            if (DtsService != null)
            {
                start = DtsService.Start;
                end = DtsService.End;
            }
            var result = Dongle.ble_cmd_attclient_find_information(ConnectionHandle, start, end);
            WaitForCompletion();
            // A copy is returned so later AddAttribute calls from discovery events do not change
            // the list the caller iterates.
            return new List<BleAttribute>(Attributes);
        }

        /// <summary>
        /// Writes the specified data to the ClientCharacteristicConfiguration of the specified characteristic.
        /// </summary>
        private void SetCharacteristicConfiguration(IEnumerable<BleAttribute> attributes, byte[] characterisitcUuid, byte[] data)
        {
            // A missing configuration is only logged; the following chara.Handle access then
            // throws a NullReferenceException.
            var chara = SearchClientCharactaristicConfiguration(attributes, characterisitcUuid);
            if (chara == null) logger.Error("ClientCharacteristicConfiguration for {0} was not found.", TypConvertierungen.ByteArrayToHexString(characterisitcUuid, false, '.'));
            var result = Dongle.ble_cmd_attclient_attribute_write(ConnectionId, chara.Handle, data);
            logger.Debug("SetCharacteristicConfiguration on Handle 0x{0:X} started. Result: {1}",chara.Handle, SoltedorBluetoothDongle.GetBleErrorText(result.result));
            WaitForCompletion();
        }
        #endregion
        #region Helper Methods
        /// <summary>
        /// Searches the ClientCharacteristicConfiguration for the characteristic. Must be given in sorted ascending BleAttributes list.
        /// </summary>
        /// <param name="attributes">The attributes to search in.</param>
        /// <param name="characterUid">The UUID of the characteristic for which to search.</param>
        /// <returns></returns>
        static private BleAttribute SearchClientCharactaristicConfiguration(IEnumerable<BleAttribute> attributes, byte[] characterUid)
        {
            // The configuration descriptor is the first ClientCharacteristicConfiguration
            // attribute after the matching characteristic, so the list must be in ascending handle
            // order. Once matched, the flag stays set.
            bool lastCharacterIsCorrect = false;
            foreach (var attribute in attributes)
            {
                if (lastCharacterIsCorrect &&
                    attribute.Uuid.SequenceEqual(SoltedorBluetoothDongle.ClientCharacteristicConfigurationUuid))
                {
                    return attribute;
                }
                if (attribute.Uuid.SequenceEqual(characterUid))
                {
                    lastCharacterIsCorrect = true;
                    continue;
                }
            }
            return null;
        }
        #endregion

        /// <summary>
        /// Used when initializing the connection, adds an attribute to the list of attributes found.
        /// </summary>
        public void AddAttribute(BleAttribute character)
        {
            Attributes.Add(character);
        }
        /// <summary>
        /// Used when initializing the connection, adds a service to the list of services found.
        /// </summary>
        public void AddService(BleService service)
        {
            BluetoothServices.Add(service);
            // Only 16-byte (128-bit) UUIDs can match the tunnelling service; 16-bit UUIDs are
            // stored but skipped here.
            if (service.Uuid.Length == SoltedorBluetoothDongle.CustomUuidLength)
            {
                if (service.Uuid.SequenceEqual(SoltedorBluetoothDongle.DtsServiceUuid))
                {
                    this.DtsService = service;
                }
            }
        }

        /// <summary>
        /// Used when initializing the connection, sets the subscription to the notifications of the necessary characteristics.
        /// </summary>
        /// <param name="device">The device of this connection.</param>
        public void InitializeConnection(BleDevice device)
        {
            this.Device = device;
            this.IsConnected = true;
            // Order matters: services must be found first so DtsService can narrow the attribute
            // search.
            this.FindServiceInformations();

            var attributes = this.FindAttributeHandles();

            var collectorAttribute = attributes.Where(a => a.Uuid.SequenceEqual(SoltedorBluetoothDongle.CollectorCharacteristicUuid)).FirstOrDefault();
            var sensorAttribute = attributes.Where(a => a.Uuid.SequenceEqual(SoltedorBluetoothDongle.SensorCharacteristicUuid)).FirstOrDefault();
            this.CharacteristicCollector = collectorAttribute;
            this.CharacteristicSensor = sensorAttribute;

            // Each configuration write waits for its procedure to complete before the next is
            // started, because all procedures share ProcedureCompleteEvent.
            this.SetCharacteristicConfiguration(attributes, SoltedorBluetoothDongle.SensorCharacteristicUuid, SoltedorBluetoothDongle.ClientCharacteristicConfigurationNotify);
            this.SetCharacteristicConfiguration(attributes, SoltedorBluetoothDongle.CollectorCharacteristicUuid, SoltedorBluetoothDongle.ClientCharacteristicConfigurationNotify);
        }

        /// <summary>
        /// Method to receive attribute changes for this connection. Handles the notifications from the collector and sensor.
        /// </summary>
        /// <param name="arg">The received response.</param>
        public void OnAttributeValueReceived(BgApi.ble_msg_attclient_attribute_value_evt_t arg)
        {
            // Both characteristics are set in InitializeConnection and set to null on disconnect;
            // a notification arriving then makes these handle lookups throw.
            if (arg.atthandle == CharacteristicCollector.Handle)
            {
                HandleCollectorData(arg.value);
            }
            else if (arg.atthandle == CharacteristicSensor.Handle)
            {
                HandleSensorData(arg.value);
            }
        }

        #region Packet Exchange Methods
        /// <summary>
        /// Adds the data to the PacketCollector and handles the packet if it is the last.
        /// </summary>
        private void HandleSensorData(byte[] value)
        {
            PacketCollector.AddPacket(value);
            if (PacketCollector.HasFinalPacket())
            {
                #region Handling Packet
                byte[] trame = PacketCollector.ConstructCompletePacket();
                // The collector is emptied right after assembling, so the next notification begins
                // a new packet rather than adding to this one.
                PacketCollector.Clear();
                SoltedorPacket packet = new SoltedorPacket();
                packet.RawPacket = trame;
                packet.FillFromByteData(trame);
                // Responses and requests go to separate slots and events, so a request arriving
                // while a response is awaited does not wake the response waiter.
                if (packet.IsResponse)
                {
                    logger.Debug("Registering Packet as Response.");
                    this.LastReceivedResponsePacket = packet;
                    ResponseReceivedEvent.Set();
                }
                else
                {
                    logger.Debug("Registering Packet as Request.");
                    this.LastReceivedRequestPacket = packet;
                    // Requests are acknowledged on a pool thread while this callback waits up to
                    // 1000 ms for that write, so RequestReceivedEvent is raised only after the
                    // confirmation has been sent or the wait has expired.
                    ThreadPool.QueueUserWorkItem(state =>
                    {
                        this.SendPacketConfirmation();
                        this.AcknowledgedRequestEvent.Set();
                    });
                    // The wait result is ignored: after 1000 ms the request is signalled even if
                    // the confirmation was not yet written.
                    this.AcknowledgedRequestEvent.WaitOne(1000);
                    RequestReceivedEvent.Set();
                }
                #endregion
            }
        }
        private void SendPacketConfirmation()
        {
            Dongle.ble_cmd_attclient_write_command(this.ConnectionHandle, CharacteristicSensor.Handle, new byte[] {0x0F});
        }
        /// <summary>
        /// Writes the BLE error code into the variable LastDtsStatus and notifies if Receive Acknowledgement.
        /// </summary>
        private void HandleCollectorData(byte[] value)
        {
            // The first byte is the status; an empty value array makes this throw. Only 0x0F
            // counts as an acknowledgement; any other status is just stored.
            LastDtsStatus = value[0];
            if (LastDtsStatus == 0x0F)
            {
                ReceiveAcknowledgementEvent.Set();
            }
        }
        /// <summary>
        /// Writes the specified data in SOLTEDOR Tunneling Service Syntax into the connected device.
        /// </summary>
        public bool SendBytesThroughSoltedorTunnelingService(byte[] data)
        {
            // Cleared before sending, so a response still held from an earlier exchange is not
            // returned for this one.
            LastReceivedResponsePacket = null;
            ResponseReceivedEvent.Reset();
            ReceiveAcknowledgementEvent.Reset();
            var packets = BlePacketCollector.GenerateBlePackets(data);
            // Chunks are written one after another as write commands; one acknowledgement is
            // awaited only after the last chunk.
            foreach (var packet in packets)
            {
                logger.Debug("Packet {0} of {1} written.", packet.Index, packet.MaxIndex);
                var result = Dongle.ble_cmd_attclient_write_command(ConnectionHandle, CharacteristicCollector.Handle, packet.BuildByteData());
            }
            var flag = WaitForReceiveAcknowledgement();
            logger.Debug("Receive Acknowledgement. Success: {0}, Status: {1}",flag,LastDtsStatus);
            return flag;
        }
        /// <summary>
        /// Method that waits for Receive Acknowledgement.
        /// </summary>
        /// <param name="maxWaitTime">The maximum time to wait for the Receive Acknowledgement.</param>
        private bool WaitForReceiveAcknowledgement(int maxWaitTime = 1000)
        {
            // The manual-reset event is reset before the chunks are written, so an acknowledgement
            // received during or after the chunk writes ends the wait.
            if (!ReceiveAcknowledgementEvent.WaitOne(maxWaitTime))
            {
                logger.Debug("Timeout: Receive Acknowledgement is missing.");
                return false;
            }
            return true;
        }
        public SoltedorResponse WaitForResponseFromDevice(int maxWaitTime = 1050)
        {
            SoltedorResponse response = new SoltedorResponse();
            // Reset when sending, so a response signalled after the send but before this call is
            // still seen; it is reset again once consumed.
            if (!ResponseReceivedEvent.WaitOne(maxWaitTime))
            {
                response.Fehlercode = DatenpaketFehlercode.Timeout;
                logger.Debug("Timeout while waiting for Response.", "WaitForResponseFromDevice");
                return response;
            }
            ResponseReceivedEvent.Reset();
            // The packet is taken before confirming, and the device is confirmed with the single
            // byte 0x0F, the same value that counts as an acknowledgement in HandleCollectorData.
            var packet = LastReceivedResponsePacket;
            SendPacketConfirmation();
            response.Fehlercode = DatenpaketFehlercode.OK;
            response.Packet = packet;
            return response;
        }

        public SoltedorResponse WaitForRequestFromDevice(int maxWaitTime = 5000)
        {
            SoltedorResponse response = new SoltedorResponse();
            // Auto-reset event: one received request satisfies one wait, and a request that
            // arrived before this call is still delivered because nothing resets it first.
            if (!RequestReceivedEvent.WaitOne(maxWaitTime))
            {
                response.Fehlercode = DatenpaketFehlercode.Timeout;
                logger.Debug("Timeout in {0}.", "WaitForRequestFromDevice");
                return response;
            }
            var packet = LastReceivedRequestPacket;
            response.Fehlercode = DatenpaketFehlercode.OK;
            response.Packet = packet;
            return response;
        }
        #endregion

        #region Disconnect
        /// <summary>
        /// Disconnects this specific device. Retries to achieve a disconnect if the first try was not successful.
        /// </summary>
        /// <remarks>
        /// Will return if:
        ///   - The device was not connected.
        ///   - The disconnect was successful.
        /// or throws a timeout/failure exception otherwise.
        /// </remarks>
        public void Disconnect()
        {
            logger.Debug("Executing Disconnect.");
            for (int i = 0; i < SoltedorBluetoothDongle.DisconnectRetries; i++)
            {
                logger.Debug("Try number {0} to disconnect.",i+1);
                // if the connection was closed by the device, return
                if (!IsConnected)
                {
                    logger.Debug($"Device is already disconnected.");
                    return;
                }
                var result = Dongle.ble_cmd_connection_disconnect(ConnectionHandle);
                if (result.result == 0)
                {
                    // supervision timeout in 10 ms
                    var disconnectWaitTime = SoltedorBluetoothDongle.CalculateSupervisionTimeoutIn10Ms(ConnectionIntervalMax, Latency) * 10;
                    if (!DisconnectEvent.WaitOne(disconnectWaitTime))
                        logger.Debug($"Disconnect had a timeout.");

                    // After a timeout the loop retries only while IsConnected is still true.
                    if (!IsConnected)
                    {
                        logger.Debug($"Device disconnected successfully.");
                        return;
                    }
                }
                else
                {
                    // Result code 0x186 is treated as already disconnected and returns without
                    // throwing; any other nonzero result aborts with no retry.
                    if (result.result == 0x186)
                    {
                        logger.Warn("Disconnect was not successful, because the device was not connected.");
                        return;
                    }
                    throw new BleConnectionDisconnectFailedException($"Result of Disconnect was not 0. Instead was {result.result}");
                }
            }
            // Reached only when every try was accepted but no disconnect event cleared
            // IsConnected.
            throw new TimeoutException($"Disconnect tried several times to disconnect, but timed out.");
        }
        #endregion

        #region Clean Up
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // ReceiveAcknowledgementEvent is not among the events disposed here.
                    this.DisconnectEvent.Dispose();
                    this.ProcedureCompleteEvent.Dispose();
                    this.RequestReceivedEvent.Dispose();
                    this.AcknowledgedRequestEvent.Dispose();
                    this.ResponseReceivedEvent.Dispose();
                }
                disposedValue = true;
            }
        }
        /// <summary>
        /// Cleans up resources, especially for AutoResetEvents.
        /// </summary>
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }
        #endregion
    }
}
