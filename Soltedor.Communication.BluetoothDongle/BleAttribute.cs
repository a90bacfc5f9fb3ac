/*
 * Pairs a UUID byte array with an integer handle and prints them as the handle, a colon and
 * hyphenated hex.
 */
using System;

namespace Soltedor.Communication.BluetoothDongle
{
    public class BleAttribute
    {
        public byte[] Uuid { get; set; }

        public int Handle { get; set; }

        public override string ToString()
        {
            return string.Format("{0}: {1}", this.Handle, BitConverter.ToString(this.Uuid));
        }
    }

}
