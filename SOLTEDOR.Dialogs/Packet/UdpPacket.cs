/*
 * Holds a received packet together with the IP address of its sender.
 */
using System.Net;

namespace SOLTEDOR.Dialogs.Packet
{
    public class UdpPacket
    {
        public SoltedorPacket Paket { get; set; }
        public IPAddress SourceIPAddress { get; set; }

        public bool IstPaketFuerTarget(string targetKennung)
        {
            if (string.IsNullOrEmpty(targetKennung))
            {
                return false;
            }

            // Matches when the target's identity text equals targetKennung, or when the target is
            // the master broadcast address (type 1, serial all 0xFF).
            return targetKennung == this.Paket.Target.ToStringAsIdentityValue() || this.Paket.Target.IsMasterBroadcastAddress();
        }
    }
}
