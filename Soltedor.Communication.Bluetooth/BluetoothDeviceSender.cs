/*
 * Sends raw Soltedor packets to one BLE device through a shared dongle and returns the device's
 * reply as a SoltedorResponse. Before each send it connects, or reconnects, when no live
 * connection exists. A failed connect, a failed send or a send without waiting all produce a
 * response with an error code and a null packet. All of this runs under a lock on the dongle
 * object.
 */
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.Enums.Firmware;
using Soltedor.Communication.BluetoothDongle;
using NLog;
using Logger = NLog.Logger;

namespace Soltedor.Communication.Bluetooth
{
    public class BluetoothDeviceSender : IDeviceSender
    {
        private SoltedorBluetoothDongle Dongle { get; set; }
        public SoltedorBluetoothConnection Connection { get; set; }
        BleDevice Device { get; set; }

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public BluetoothDeviceSender(SoltedorBluetoothDongle dongle, BleDevice device)
        {
            Dongle = dongle;
            Device = device;
        }

        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            // Locking on the shared dongle serializes every sender that uses the same dongle, so
            // connects and request/response pairs never interleave.
            lock (Dongle)
            {
                if(Connection == null || !Connection.IsConnected)
                {
                    logger.Debug("Device is not connected anymore. Trying reconnect.");
                    // Prefers the device held by the previous connection over the one given to the
                    // constructor.
                    BleDevice deviceToConnect = Device;
                    if (Connection != null)
                        deviceToConnect = Connection.Device;

                    Connection = Dongle.ConnectSoltedorDevice(deviceToConnect);
                    // Keeps the device the dongle actually connected to, so later reconnects reuse
                    // it.
                    Device = Connection.Device;
                    if (!Connection.IsConnected)
                    {
                        logger.Warn("Can't send Request, Device is not connected to Dongle!");
                        return new SoltedorResponse
                        {
                            Fehlercode = DatenpaketFehlercode.IO_GERAET_ANWESEND,
                            Packet = null
                        };
                    }
                }

                // Only the packet's raw bytes go out through the tunneling service. Addressing and
                // encryption are already in RawPacket.
                var success = Connection.SendBytesThroughSoltedorTunnelingService(packet.RawPacket);

                if (!success)
                {
                    return new SoltedorResponse
                    {
                        Fehlercode = DatenpaketFehlercode.IO_SENDFEHLER,
                        Packet = null
                    };
                }

                // Without waiting, no reply is read, and the connection makes an empty dialog of it.
                if (!waitForResponse)
                {
                    return new SoltedorResponse
                    {
                        Fehlercode = DatenpaketFehlercode.RequiresResponseButNoResponseRequested,
                        Packet = null
                    };
                }

                // The wait uses the packet's own timeout, so each request type can allow a
                // different reply time.
                return Connection.WaitForResponseFromDevice(packet.TimeoutInMilliseconds);
            }
        }

        /// <summary>
        /// Needs a Connection, either from a prior SendRequest or assigned from outside. Otherwise
        /// Connection is null.
        /// </summary>
        public void Disconnect()
        {
            Connection.Disconnect();
        }
    }
}
