/*
 * Decorates another device sender by writing each outgoing packet, and any received packet, to the
 * debug log as dot-separated hex. The request and its result pass through unchanged.
 */
using NLog;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication.NetworkLayer
{
    public class PacketLoggerDeviceSender : IDeviceSender
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        private IDeviceSender sender;
        
        public PacketLoggerDeviceSender(IDeviceSender deviceSender)
        {
            this.sender = deviceSender;
        }

        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            // The lambda defers building the hex string until NLog actually writes a debug entry.
            logger.Debug(()=>"Packet to be sent: " + packet.RawPacket.ByteArrayToHexString(false, '.'));
            // Exceptions from the inner sender propagate; by then the outgoing packet has already
            // been logged.
            SoltedorResponse response = sender.SendRequest(packet, waitForResponse);
            // A sender can return no response, or one without a Packet, when it did not wait
            // for a reply.
            if (response != null && response.Packet != null)
                logger.Debug(() => "Packet received: " + response.Packet.RawPacket.ByteArrayToHexString(false, '.'));

            return response;
        }

        public void Disconnect()
        {
            this.sender.Disconnect();
        }
    }

}
