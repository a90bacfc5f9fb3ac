/*
 * Decorates another device sender by timing each request with one shared stopwatch and keeping
 * every duration in milliseconds. CalculateAverage reports the mean of those durations.
 */
using SOLTEDOR.Dialogs.Packet;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace SOLTEDOR.Communication.NetworkLayer
{
    public class PerformanceMeasureDeviceSender : IDeviceSender
    {
        private IDeviceSender Sender;
        private ICollection<long> Timings = new List<long>();
        private Stopwatch sw = new Stopwatch();

        public PerformanceMeasureDeviceSender(IDeviceSender sender)
        {
            this.Sender = sender;
        }

        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            sw.Start();
            SoltedorResponse result = Sender.SendRequest(packet, waitForResponse);
            sw.Stop();
            // ElapsedMilliseconds counts whole milliseconds, so a request under 1 ms records 0.
            // Reset makes the next request start from zero.
            Timings.Add(sw.ElapsedMilliseconds);
            sw.Reset();
            return result;
        }

        public double CalculateAverage()
        {
            // Timings of 10, 20 and 30 give 20. Before any request, LINQ Average throws
            // InvalidOperationException.
            return this.Timings.Average();
        }

        public void Disconnect()
        {
            this.Sender.Disconnect();
        }
    }
}
