/*
 * Checks that DalbevioDialogEncryption on the PC side and the TestDevice's encryption read each
 * other's packets, once uncoupled and once coupled. The device's Answer callback picks a reply by
 * request type. The PC's shared key is derived from the master private key and the device's public
 * key before the encryption is initialised. A connection over an in-memory sender hands each
 * outgoing packet to the device and keeps the last one in wire, and the test checks reply
 * contents, a flag byte, packet length and the encryption type.
 */
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.ZalraTia;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// 005's encryption over sollebex and dalbevio5 on the PC's side, against <see cref="TestDevice"/>, whose
    /// SoltedorCommunicationEncryption reads each request and builds each reply.
    /// </summary>
    public class ZalraTiaTests
    {
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void DalbevioDialogEncryption_AndSoltedorCommunicationEncryption_ReadWhatTheOtherWrites(bool coupled)
        {
            var device = new TestDevice("62.0012AB34", coupled);
            // Firmware requests get main version 3; any other request is cast to
            // ConfigOnlineRequest and its Device_IP echoed, so a garbled request shows up in the
            // IP assertion.
            device.Answer = request =>
            {
                if (request is FirmwareVersionReadRequest) return new FirmwareVersionReadResponse { Status = StatusCode.OK, Data = { MainVersion = 3 } };
                var online = new ConfigOnlineResponse { Status = StatusCode.OK };
                online.Data.Device_IP = ((ConfigOnlineRequest)request).Daten.Device_IP;
                return online;
            };
            var target = device.Connect().Device;
            // The PC's shared key, made through sollebex from its private key and the device's public key.
            var keys = new DalbeVioKeyGenerator();
            // The shared key goes on target.Routing before InitEncryption receives target; the
            // generator is disposed as soon as the key exists.
            target.Routing.SharedKey = keys.CreateSharedFromPublicAndPrivateKey((CryptoKey)TestDevice.MasterKey, (CryptoKey)device.Alive.PublicKey);
            keys.Dispose();
            var encryption = new DalbevioDialogEncryption();
            encryption.InitEncryption(TestDevice.Master, target);
            // wire holds the last packet passed to the device, so the checks below look at the
            // firmware request.
            byte[] wire = null;
            var connection = new DeviceConnectionFactory(null).CreateConnection(encryption, new InMemorySender { Device = bytes => device.Handle(wire = bytes) });

            Assert.Equal(3, ((FirmwareVersionReadResponse)connection.SendDialog(new FirmwareVersionReadRequest())).Data.MainVersion);
            // Byte 10 is 0x03 when coupled and 0 otherwise; the length is 13 + 24 + 2 + 16 when
            // coupled and 13 + 2 + 4 when not.
            Assert.Equal(coupled ? 0x03 : 0x00, wire[10]);
            Assert.Equal(coupled ? 13 + 24 + 2 + 16 : 13 + 2 + 4, wire.Length);
            Assert.Equal(coupled ? PacketType.StrictCounterMode | PacketType.Encryption : 0, encryption.EncryptionType);

            // A two-character command code: 0xAA goes as "J6".
            var request = new ConfigOnlineRequest { Daten = { Update = OnlineFunctionUpdate.Online_Funktionen, Device_IP = "192.168.10.20" } };
            Assert.Equal("192.168.10.20", ((ConfigOnlineResponse)connection.SendDialog(request)).Data.Device_IP);
            // Requests keeps the device's parsed requests in order, so index 1 is the second
            // dialog.
            Assert.IsType<ConfigOnlineRequest>(device.Requests[1]);
        }
    }
}
