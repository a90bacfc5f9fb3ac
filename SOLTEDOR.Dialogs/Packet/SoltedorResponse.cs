/*
 * Pairs a received packet with a packet error code. Both properties stay unset until assigned.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Packet
{
    public class SoltedorResponse
    {
        public DatenpaketFehlercode Fehlercode { get; set; }

        public SoltedorPacket Packet { get; set; }

        public SoltedorResponse()
        {
        }
    }
}
