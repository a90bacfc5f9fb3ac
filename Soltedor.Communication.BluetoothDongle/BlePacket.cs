/*
 * Frames one fragment of a larger message as an index byte, a count byte and a payload, read and
 * written through the binary reader and writer of its base class.
 */
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;
using System.Diagnostics;
using System.Linq;
using System.Text;

namespace Soltedor.Communication.BluetoothDongle
{
    [DebuggerDisplay("{Index}, {MaxIndex}, {Payload}")]
    public class BlePacket : SoltedorBinaryBase
    {
        public byte Index { get; set; }
        public byte MaxIndex { get; set; }
        public byte[] Payload { get; set; }

        /// <summary>
        /// Index counts from 1, so a message of three fragments runs 1, 2, 3, and fragment 3 is the
        /// final one.
        /// </summary>
        public bool IsFirstPacket => this.Index == 1;
        public bool IsFinalPacket => this.Index == this.MaxIndex;

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Index = reader.ReadByte();
            this.MaxIndex = reader.ReadByte();
            // Everything after the two header bytes up to the end of the stream is payload, so the
            // payload length comes from the stream length rather than from a field in the packet.
            long remainingBytes = reader.BaseStream.Length - reader.BaseStream.Position;
            this.Payload = reader.ReadBytes((int)remainingBytes);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Index);
            writer.Write(this.MaxIndex);
            writer.Write(this.Payload);
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Index: ");
            sb.AppendLine(this.Index.ToString());
            sb.Append("MaxIndex: ");
            sb.AppendLine(this.MaxIndex.ToString());
            sb.Append("Payload: ");
            sb.AppendLine(TypConvertierungen.ByteArrayToHexString(this.Payload, false, '.'));
            return sb.ToString();
        }
    }
}
