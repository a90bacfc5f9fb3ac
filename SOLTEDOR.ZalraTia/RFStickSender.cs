using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Sends a packet by radio through the RF stick (dalbevio52.Send_Packet on interface 2, on the sync word of the
    /// target) and returns the lock's reply. No reply is a timeout; a packet the stick could not send is a send error.
    /// </summary>
    public class RFStickSender : IDeviceSender
    {
        const byte InterfaceRF = 2;
        const int NoReply = 3;

        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            string reply = "";
            int result = RFStickBroadcaster.Stick.Send_Packet(TypConvertierungen.ByteArrayToHexString(packet.RawPacket), InterfaceRF, ref reply);
            if (result != 0)
            {
                return new SoltedorResponse { Fehlercode = result == NoReply ? DatenpaketFehlercode.ERROR_TIMEOUT : DatenpaketFehlercode.IO_SENDFEHLER };
            }
            return new SoltedorResponse { Packet = SoltedorPacket.FromByteArray(TypConvertierungen.HexStringToByteArray(reply)) };
        }

        /// <summary>
        /// A radio link holds no connection.
        /// </summary>
        public void Disconnect()
        {
        }
    }
}
