/*
 * Holds the battery block embedded in a long alive, read and written as 21 bytes in a fixed order:
 * six single bytes, three 32-bit values, one 16-bit value and a final byte. AliveResponse fills it
 * in place and scales Batt_UL by 16 for a millivolt figure.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class BatteryInfoResetDataset : SoltedorDataset
    {
        public byte Batt_WS { get; set; }

        public byte Batt_CAP { get; set; }

        public byte Batt_UL { get; set; }

        public byte Batt_Grad { get; set; }

        /// <summary>
        /// Signed byte, so a raw 0xF6 is read as -10.
        /// </summary>
        public sbyte Batt_Temp { get; set; }

        public byte Batt_UL_Norm { get; set; }

        public int Batt_Change_Date { get; set; }

        public int Batt_Change_Cycles { get; set; }

        public int Batt_Change_Energy { get; set; }

        public int Batt_Management_Cycles { get; set; }

        public byte Batt_WSRD { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Batt_WS = reader.ReadByte();
            Batt_CAP = reader.ReadByte();
            Batt_UL = reader.ReadByte();
            Batt_Grad = reader.ReadByte();
            Batt_Temp = reader.ReadSByte();
            Batt_UL_Norm = reader.ReadByte();
            // The unsigned 32-bit fields are cast to int, so values above int.MaxValue come out
            // negative; the uint casts in BuildByteData write back the same bits.
            Batt_Change_Date = (int)reader.ReadUInt32();
            Batt_Change_Cycles = (int)reader.ReadUInt32();
            Batt_Change_Energy = (int)reader.ReadUInt32();
            // Widened from UInt16; BuildByteData casts back to ushort, so a value set above 65535
            // loses its upper bits.
            Batt_Management_Cycles = reader.ReadUInt16();
            Batt_WSRD = reader.ReadByte();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Batt_WS);
            writer.Write(Batt_CAP);
            writer.Write(Batt_UL);
            writer.Write(Batt_Grad);
            writer.Write(Batt_Temp);
            writer.Write(Batt_UL_Norm);
            writer.Write((uint)Batt_Change_Date);
            writer.Write((uint)Batt_Change_Cycles);
            writer.Write((uint)Batt_Change_Energy);
            writer.Write((ushort)Batt_Management_Cycles);
            writer.Write(Batt_WSRD);
        }
    }
}
