/*
 * Describes one scanned device: its radio address and address type, collected signal readings, and
 * the identifiers, wakeup card UID, feature unlock and firmware revision taken from its
 * manufacturer data. Identity rests only on the address bytes, so Equals, GetHashCode and ToString
 * all derive from them, while ToCsvString writes the descriptive fields as one semicolon-separated
 * line.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

using SOLTEDOR.Dialogs;
using BgApiDriver;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Enums.Firmware;
using System.Diagnostics;
using System;

namespace Soltedor.Communication.BluetoothDongle
{
    [DebuggerDisplay("{SoltedorAddress} - {Address}")]
    public class BleDevice
    {
        public string AddressString => BitConverter.ToString(this.Address.Address);
        public bd_addr Address { get; set; }
        public SoltedorAddress SoltedorAddress { get; set; }
        public int AddressType { get; set; }
        public ICollection<int> RSSI { get; set; }
            = new List<int>();
        public SoltedorAddress ObjectId { get; set; }
        public byte[] CpuId { get; set; }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private DateTime? lastNotified = null;
        public DateTime? LastNotified { get => lastNotified; set => lastNotified = value; }
        public ushort ConnectionIntervalMin { get; set; } = 0;
        public ushort ConnectionIntervalMax { get; set; } = 0;
        public byte[] WakeupCardUid { get; set; } = new byte[7];
        public FunctionUnlock FeatureUnlock { get; set; } = FunctionUnlock.none;
        public UInt16 FirmwareRevision { get; set; } = 0;

        public bool ScanResponseReceived { get; set; } = false;
        public bool AdvertisementReceived { get; set; } = false;

        public override bool Equals(object obj)
        {
            BleDevice other = obj as BleDevice;
            if (other == null)
            {
                return false;
            }
            else
            {
                // Two devices are equal when their address bytes match, whatever their other
                // fields hold.
                return this.Address.Address.SequenceEqual(other.Address.Address);
            }
        }

        public override int GetHashCode()
        {
            // Hashing the hex string of those same bytes gives equal devices equal hash codes.
            return this.AddressString.GetHashCode();
        }

        public override string ToString()
        {
            return this.AddressString;
        }

        /// <summary>
        /// Field order is Soltedor address, radio address, object ID, wakeup card UID with dots
        /// between bytes, feature unlock name and firmware revision, with no header and no trailing
        /// separator.
        /// </summary>
        public string ToCsvString()
        {
            StringBuilder stb = new StringBuilder();
            stb.Append((string)this.SoltedorAddress);
            stb.Append(";");
            stb.Append(this.AddressString);
            stb.Append(";");
            stb.Append((string)this.ObjectId);
            stb.Append(";");
            stb.Append(TypConvertierungen.ByteArrayToHexString(this.WakeupCardUid, false, '.'));
            stb.Append(";");
            stb.Append(this.FeatureUnlock);
            stb.Append(";");
            stb.Append(this.FirmwareRevision);
            return stb.ToString();
        }
    }





}
