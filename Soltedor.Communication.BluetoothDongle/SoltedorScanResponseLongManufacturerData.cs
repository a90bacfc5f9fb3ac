/*
 * Decodes three more fixed-layout manufacturer-data blocks: the long scan response, the short
 * advertisement and the short scan response. Each CreateFromBytes copies byte ranges at fixed
 * offsets into pre-sized arrays or SoltedorAddress values, and each ToString lists the fields on
 * one line with ' ; ' between them.
 */
using System;
using System.Linq;
using System.Text;
using SOLTEDOR.Dialogs;

namespace Soltedor.Communication.BluetoothDongle
{
    public class SoltedorScanResponseLongManufacturerData
    {
        public byte[] CompanyId { get; set; } = new byte[2];
        public byte[] CpuId { get; set; } = new byte[12];
        public byte[] BodynumberLabel { get; set; } = new byte[10];

        /// <summary>
        /// Byte arrays print as hyphenated hex, for example 01-A2.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("CompanyId: " + BitConverter.ToString(this.CompanyId));
            sb.Append(" ; CpuId: " + BitConverter.ToString(this.CpuId));
            sb.Append(" ; BodynumberLabel: " + BitConverter.ToString(this.BodynumberLabel));
            return sb.ToString();
        }

        /// <summary>
        /// The layout is 24 bytes: 0–1 company ID, 2–13 CPU ID and 14–23 body number label; with
        /// fewer bytes BlockCopy throws.
        /// </summary>
        public static SoltedorScanResponseLongManufacturerData CreateFromBytes(byte[] data)
        {
            SoltedorScanResponseLongManufacturerData result
                = new SoltedorScanResponseLongManufacturerData();
            Buffer.BlockCopy(data, 0, result.CompanyId, 0, 2);
            Buffer.BlockCopy(data, 2, result.CpuId, 0, 12);
            Buffer.BlockCopy(data, 14, result.BodynumberLabel, 0, 10);
            return result;
        }

    }

    /// <summary>
    /// Carries the same type serial, object ID and spec version as the long advertisement, but
    /// without the wakeup card UID, feature unlock or firmware revision.
    /// </summary>
    public class SoltedorAdvertisementShortManufacturerData
    {
        public byte[] CompanyId { get; set; } = new byte[2];
        public SoltedorAddress TypeSerial { get; set; } = new SoltedorAddress();
        public SoltedorAddress ObjectId { get; set; } = new SoltedorAddress();
        public byte ComSpecVersion { get; set; } = 0;

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(string.Format("{0}: {1}", nameof(this.TypeSerial), this.TypeSerial));
            sb.Append(string.Format(" ; {0}: {1}", nameof(this.ObjectId), this.ObjectId));
            sb.Append(" ; CompanyId: " + BitConverter.ToString(this.CompanyId));
            sb.Append(string.Format(" ; {0}: {1}", nameof(this.ComSpecVersion), this.ComSpecVersion));
            return sb.ToString();
        }

        /// <summary>
        /// The layout is 12 bytes: 0–1 company ID, 2–6 type serial, 7–10 object ID and 11 spec
        /// version; here the version sits last, unlike the long form, where it is byte 2.
        /// </summary>
        public static SoltedorAdvertisementShortManufacturerData CreateFromBytes(byte[] data)
        {
            SoltedorAdvertisementShortManufacturerData result
                = new SoltedorAdvertisementShortManufacturerData();
            Buffer.BlockCopy(data, 0, result.CompanyId, 0, 2);

            byte[] sernr = new byte[5];
            Buffer.BlockCopy(data, 2, sernr, 0, 5);
            result.TypeSerial = SoltedorAddress.FromByteArray(sernr);

            byte[] objectid = new byte[4];
            Buffer.BlockCopy(data, 7, objectid, 0, 4);
            result.ObjectId = new SoltedorAddress(1, objectid);
            result.ComSpecVersion = data[11];
            return result;
        }
    }

    /// <summary>
    /// In the short scan response, the wakeup card UID takes the place of the long form's body
    /// number label.
    /// </summary>
    public class SoltedorScanResponseShortManufacturerData
    {
        public byte[] CompanyId { get; set; } = new byte[2];
        public byte[] CpuId { get; set; } = new byte[12];
        public byte[] WakeupCardUid { get; set; } = new byte[7];

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("CompanyId: " + BitConverter.ToString(this.CompanyId));
            sb.Append(" ; CpuId: " + BitConverter.ToString(this.CpuId));
            sb.Append(" ; WakeupCardUid: " + BitConverter.ToString(this.WakeupCardUid));
            return sb.ToString();
        }

        /// <summary>
        /// The layout is 21 bytes: 0–1 company ID, 2–13 CPU ID and 14–20 wakeup card UID.
        /// </summary>
        public static SoltedorScanResponseShortManufacturerData CreateFromBytes(byte[] data)
        {
            SoltedorScanResponseShortManufacturerData result
                = new SoltedorScanResponseShortManufacturerData();
            Buffer.BlockCopy(data, 0, result.CompanyId, 0, 2);
            Buffer.BlockCopy(data, 2, result.CpuId, 0, 12);
            Buffer.BlockCopy(data, 14, result.WakeupCardUid, 0, 7);
            return result;
        }
    }
}
