using SOLTEDOR.Communication;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Waits for a lock's radio broadcast through the RF stick (015 dalbevio52 over dalbevio5 and 020 STKCom2Dll).
    /// The stick is found on the first wait and shared with RFStickSender, as there is one stick.
    /// </summary>
    public class RFStickBroadcaster : IBroadcaster
    {
        /// <summary>
        /// The stick of this program; dalbevio52's parameterless ctor is the one for the RF stick (not IP only).
        /// </summary>
        internal static readonly dalbevio52.dalbevio52 Stick = new dalbevio52.dalbevio52();

        /// <summary>
        /// Blocks for the whole wait when no broadcast comes; null then, or when what came is no 71-byte broadcast
        /// (destination, source and the alive data).
        /// </summary>
        public BroadcastResponse WaitForBroadcast(int seconds)
        {
            bool packetDataError = false;
            int syncWord = 0;
            byte command = 0;
            byte[] data = Stick.Wait_BroadcastPacket(seconds * 1000, "", ref packetDataError, ref syncWord, ref command);
            if (packetDataError || data == null || data.Length < 71)
            {
                return null;
            }
            var broadcast = new BroadcastResponse();
            broadcast.FillFromByteData(data);
            return broadcast;
        }
    }
}
