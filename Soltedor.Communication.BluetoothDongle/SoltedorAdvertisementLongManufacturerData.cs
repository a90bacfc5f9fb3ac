/*
 * Decodes the long manufacturer-data block of an advertisement into company ID, spec version, type
 * serial, object ID, wakeup card UID, feature unlock and firmware revision, and formats these
 * fields as one line.
 */
using System;
using System.Linq;
using System.Text;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Enums.Firmware;

namespace Soltedor.Communication.BluetoothDongle
{
    public class SoltedorAdvertisementLongManufacturerData
    {
        public byte[] CompanyId { get; set; } = new byte[2];
        public byte ComSpecVersion { get; set; } = 0;
        public SoltedorAddress TypeSerial { get; set; } = new SoltedorAddress();
        public SoltedorAddress ObjectId { get; set; } = new SoltedorAddress();
        public byte[] WakeupCardUid { get; set; } = new byte[7];
        public FunctionUnlock FeatureUnlock { get; set; } = FunctionUnlock.none;
        public ushort FirmwareRevision { get; set; } = 0;
        public byte[] FutureUse { get; set; } = new byte[3];

        /// <summary>
        /// Fields are printed in a different order than in the byte layout, and byte arrays print
        /// as hyphenated hex.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(string.Format("{0}: {1}", nameof(this.TypeSerial), this.TypeSerial));
            sb.Append(string.Format(" ; {0}: {1}", nameof(this.ObjectId), this.ObjectId));
            sb.Append(" ; WakeupCardUid: " + BitConverter.ToString(this.WakeupCardUid));
            sb.Append(" ; FeatureUnlock: " + Enum.GetName(typeof(SOLTEDOR.Enums.Firmware.FunctionUnlock), this.FeatureUnlock));
            sb.Append(string.Format(" ; {0}: {1}", nameof(this.FirmwareRevision), this.FirmwareRevision));
            sb.Append(" ; CompanyId: " + BitConverter.ToString(this.CompanyId));
            sb.Append(string.Format(" ; {0}: {1}", nameof(this.ComSpecVersion), this.ComSpecVersion));
            return sb.ToString();
        }

        /// <summary>
        /// The layout is fixed at 26 bytes: 0–1 company ID, 2 spec version, 3–7 type serial, 8–11
        /// object ID, 12–18 wakeup card UID, 19–20 feature unlock, 21–22 firmware revision and
        /// 23–25 unused; shorter input throws.
        /// </summary>
        public static SoltedorAdvertisementLongManufacturerData CreateFromBytes(byte[] data)
        {
            SoltedorAdvertisementLongManufacturerData result
                = new SoltedorAdvertisementLongManufacturerData();
            Buffer.BlockCopy(data, 0, result.CompanyId, 0, 2);
            result.ComSpecVersion = data[2];
            byte[] sernr = new byte[5];
            Buffer.BlockCopy(data, 3, sernr, 0, 5);
            result.TypeSerial = SoltedorAddress.FromByteArray(sernr);

            byte[] objectid = new byte[4];
            Buffer.BlockCopy(data, 8, objectid, 0, 4);
            result.ObjectId = new SoltedorAddress(1, objectid);

            Buffer.BlockCopy(data, 12, result.WakeupCardUid, 0, 7);
            // BitConverter reads both 16-bit fields in the machine's byte order, which is
            // little-endian on common hardware, so the bytes 34 12 give 0x1234.
            result.FeatureUnlock = (FunctionUnlock)BitConverter.ToUInt16(data, 19);
            result.FirmwareRevision = BitConverter.ToUInt16(data, 21);
            Buffer.BlockCopy(data, 23, result.FutureUse, 0, 3);
            return result;
        }

    }
}
