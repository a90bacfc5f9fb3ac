/*
 * Decorates another device sender by adding the raw length of each sent and each received packet
 * to two performance counters in the "Soltedor.Communication" category. The counters are looked up
 * once in the constructor. If that fails they stay null, and requests are still forwarded, only
 * without counting.
 */
using System.Diagnostics;
using NLog;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication.NetworkLayer
{
    public class PerformanceCounterDeviceSender : IDeviceSender
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        private const string performanceCategory = "Soltedor.Communication";
        private IDeviceSender Sender;
        private PerformanceCounter ByteSentCounter;
        private PerformanceCounter ByteReceivedCounter;

        public PerformanceCounterDeviceSender(IDeviceSender sender)
        {
            this.Sender = sender;
            try
            {
                this.ByteSentCounter = PerformanceCounterHelper.GetPerformanceCounter(performanceCategory, "Bytes sent per Second", false);
                this.ByteReceivedCounter = PerformanceCounterHelper.GetPerformanceCounter(performanceCategory, "Bytes received per Second", false);
            }
            catch (System.Exception e)
            {
                // The failure is only logged, so an unavailable counter does not stop
                // communication.
                logger.Warn("Performance counters for Sender couldn't be loaded.", e);
            }
        }

        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            // Sent bytes are counted before the inner send, so a send that then throws is still
            // counted.
            if (this.ByteSentCounter != null && packet != null && packet.RawPacket != null)
            {
                this.ByteSentCounter.IncrementBy(packet.RawPacket.Length);
            }

            SoltedorResponse response = this.Sender.SendRequest(packet, waitForResponse);

            // Each link is checked because an inner sender may return no response, or a response
            // without packet data. For example, a 20-byte reply adds 20.
            if (this.ByteReceivedCounter != null && response != null && response.Packet != null && response.Packet.RawPacket != null)
            {
                this.ByteReceivedCounter.IncrementBy(response.Packet.RawPacket.Length);
            }

            return response;
        }

        public void Disconnect()
        {
            this.Sender.Disconnect();
        }
    }
}
