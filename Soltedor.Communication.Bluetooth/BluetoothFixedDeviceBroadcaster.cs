/*
 * Connects to one known BLE device and asks it for an Alive reply, turning that reply into a
 * BroadcastResponse. The Alive dialog goes through the generic DeviceConnectionBase, with
 * encryption set up for a version 2.6 device with zeroed crypto fields. A BluetoothDeviceSender
 * carries the dialog and reuses the connection just opened. No reply, or a reply that is not an
 * AliveResponse, gives null.
 */
using System.Threading;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Encryption;
using Soltedor.Communication.BluetoothDongle;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;

namespace Soltedor.Communication.Bluetooth
{
    public class BluetoothFixedDeviceBroadcaster : IBroadcaster
    {
        /// <summary>
        /// Default source address, written as the same "01.FFFFFFFF" form that the destination
        /// fallback below builds from its two parts.
        /// </summary>
        public SoltedorAddress SourceAddress { get; set; } = "01.FFFFFFFF";
        public BleDevice DeviceToFind { get; set; }
        public SoltedorBluetoothConnection Connection;
        public SoltedorBluetoothDongle Dongle { get; set; }

        public BluetoothFixedDeviceBroadcaster(SoltedorBluetoothDongle dongle, BleDevice bleDevice)
        {
            Dongle = dongle;
            DeviceToFind = bleDevice;
        }
        

        public BroadcastResponse WaitForBroadcast(int seconds)
        {
            Connection = Dongle.ConnectSoltedorDevice(DeviceToFind);

            Thread.Sleep(1);

            var aliveFromDevice = GetAliveFromDevice(Connection, SourceAddress, DeviceToFind.SoltedorAddress);
            if (aliveFromDevice == null)
            {
                return null;
            }
            var aliveSendByDeviceDestination = new SoltedorAddress("01", "FFFFFFFF");
            // A routing entry number of 0xff keeps the 01.FFFFFFFF destination. Any other value,
            // for example 3, takes the target of the packet that carried the Alive reply.
            if (aliveFromDevice.Routingeintragsnummer != 0xff)
            {
                aliveSendByDeviceDestination = aliveFromDevice.CorrespondingPacket.Target;
            }

            return new BroadcastResponse
            {
                AliveResponse = aliveFromDevice,
                SourceAddress = aliveFromDevice.TypUID,
                DestinationAddress = aliveSendByDeviceDestination
            };
        }

        private AliveResponse GetAliveFromDevice(SoltedorBluetoothConnection bleConnection, SoltedorAddress sourceAddress, SoltedorAddress deviceAddress)
        {
            // Encryption is set up for the target device's address with Crypto, Nonce and
            // Signature all 0 before any dialog is sent.
            SoltedorCommunicationEncryption encryption = new SoltedorCommunicationEncryption();

            var device = new SoltedorDevice
            {
                Version = "2.6",
                Routing = new SoltedorRouting
                {
                    Address = deviceAddress,
                    Crypto = 0,
                    Nonce = 0,
                    Signature = 0
                }
            };

            encryption.InitEncryption(sourceAddress, device);
            BluetoothDeviceSender sender = new BluetoothDeviceSender(Dongle, bleConnection.Device);
            // Handing the open connection to the sender means SendRequest skips its reconnect
            // branch while that connection is still live.
            sender.Connection = bleConnection;
            var connection = new SOLTEDOR.Communication.Connection.DeviceConnectionBase(encryption, sender);
            var aliveDialog = new AliveRequest
            {
                Handling = HandlingFlags.AnsGeraeteAdr,
                TypUID = deviceAddress,
                Timeout = 30
            };
            // The "as" cast yields null for any other response type, and WaitForBroadcast then
            // returns null.
            return connection.SendDialog(aliveDialog, true) as AliveResponse;
        }
    }
}
