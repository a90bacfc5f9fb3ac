/*
 * Splits a raw advertising payload into length-prefixed records and keeps each record's bytes in a
 * dictionary keyed by its type byte; ToString prints one line per record.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Soltedor.Communication.BluetoothDongle
{
    public class BleAdvertisementData
    {
        public IDictionary<BleDataType, byte[]> DataTags { get; set; }
            = new Dictionary<BleDataType, byte[]>();

        public override string ToString()
        {
            StringBuilder stb = new StringBuilder();
            foreach (var kvp in this.DataTags)
            {
                var s = BitConverter.ToString(kvp.Value);
                stb.AppendLine(string.Format("{0} ({1:X2}): {2}", kvp.Key, (int)kvp.Key, s));
            }
            return stb.ToString();
        }

        public BleAdvertisementData()
        { }

        public static BleAdvertisementData CreateAdvertisementDataFromBytes(byte[] data)
        {
            if (data.Length == 0)
            {
                throw new ArgumentException("Daten müssen gefüllt sein.", "data");
            }

            BleAdvertisementData result = new BleAdvertisementData();
            int curpos = 0;
            while (data.Length > curpos)
            {
                // Each record is a length byte, a type byte and length minus one data bytes: for
                // 02 01 06 the type is 01, the data is [06] and the next record starts three bytes
                // later.
                byte len = data[curpos];
                int dlen = len - 1;
                // A zero length byte ends parsing and leaves any later bytes unread.
                if (dlen < 0) { break; }
                BleDataType btype = (BleDataType)data[curpos + 1];
                byte[] daten = new byte[dlen];
                Buffer.BlockCopy(data, curpos + 2, daten, 0, dlen);
                // Add throws ArgumentException if the same type byte appears twice.
                result.DataTags.Add(btype, daten);
                curpos = curpos + len + 1;
            }
            return result;
        }
    }
}
