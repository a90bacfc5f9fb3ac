/*
 * Holds a UUID byte array with Start and End integers, with no logic of its own.
 */
namespace Soltedor.Communication.BluetoothDongle
{
    public class BleService
    {
        public byte[] Uuid { get; set; }

        public int Start { get; set; }
        public int End { get; set; }
    }

}
