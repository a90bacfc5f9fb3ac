/*
 * Holds an RF online file as three fixed-length arrays plus seven reserved bytes and converts it
 * to and from a binary stream. The constructor sizes every array to its slot, and the array
 * setters reject any other length, so a body always has the same width. Both serialization methods
 * walk the fields in one order, and reading ends by calling the base class's FillFromByteData.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// The offsets in the field names add up as 5 + 2 + 32 + 7 = 46 bytes, numbered 0 through 45.
    /// There is no leading Transponder, so RFNM_Type_and_SNR starts at offset 0.
    /// </summary>
    public class SOLTEDORObject_0A_RFOnlineFile : TransponderFileWithChecksum
    {
        private Byte[] Byte00_to_Byte04_RFNM_Type_and_SNR;
        private Byte[] Byte05_to_Byte06_RF_SYNC;
        private Byte[] Byte07_to_Byte38_KY_RFNM_PUB;
        private Byte Byte39_FutureUse_byte_1;
        private Byte Byte40_FutureUse_byte_2;
        private Byte Byte41_FutureUse_byte_3;
        private Byte Byte42_FutureUse_byte_4;
        private Byte Byte43_FutureUse_byte_5;
        private Byte Byte44_FutureUse_byte_6;
        private Byte Byte45_FutureUse_byte_7;

        /// <summary>
        /// Takes no arguments, since no field here is a Transponder. A fresh instance writes 46
        /// zero bytes.
        /// </summary>
        public SOLTEDORObject_0A_RFOnlineFile()
        {
            this.RFNM_Type_and_SNR = new Byte[0x05];

            this.RF_SYNC = new Byte[0x02];
            this.KY_RFNM_PUB = new Byte[0x20];
            this.FutureUse_byte_1 = 0x00;
            this.FutureUse_byte_2 = 0x00;
            this.FutureUse_byte_3 = 0x00;
            this.FutureUse_byte_4 = 0x00;
            this.FutureUse_byte_5 = 0x00;
            this.FutureUse_byte_6 = 0x00;
            this.FutureUse_byte_7 = 0x00;
        }

        public Byte[] RFNM_Type_and_SNR
        {
            get { return Byte00_to_Byte04_RFNM_Type_and_SNR; }
            set
            {
                // A wrong length throws ArgumentOutOfRangeException and keeps the old array. A
                // null value fails on value.Length. The array is stored by reference, not copied.
                if (value.Length != 0x05)
                    throw new ArgumentOutOfRangeException("value", "RFNM_Type_and_SNR length must by 5 not " + value.Length);

                Byte00_to_Byte04_RFNM_Type_and_SNR = value;
            }
        }

        public Byte[] RF_SYNC
        {
            get { return Byte05_to_Byte06_RF_SYNC; }
            set
            {
                if (value.Length != 0x02)
                    throw new ArgumentOutOfRangeException("value", "RF_SYNC length must by 2 not " + value.Length);

                Byte05_to_Byte06_RF_SYNC = value;
            }
        }

        public Byte[] KY_RFNM_PUB
        {
            get { return Byte07_to_Byte38_KY_RFNM_PUB; }
            set
            {
                // 0x20 is 32, the width of offsets 7–38.
                if (value.Length != 0x20)
                    throw new ArgumentOutOfRangeException("value", "KY_RFNM_PUB length must by 32 not " + value.Length);

                Byte07_to_Byte38_KY_RFNM_PUB = value;
            }
        }

        public Byte FutureUse_byte_1
        {
            get { return Byte39_FutureUse_byte_1; }
            set { Byte39_FutureUse_byte_1 = value; }
        }

        public Byte FutureUse_byte_2
        {
            get { return Byte40_FutureUse_byte_2; }
            set { Byte40_FutureUse_byte_2 = value; }
        }

        public Byte FutureUse_byte_3
        {
            get { return Byte41_FutureUse_byte_3; }
            set { Byte41_FutureUse_byte_3 = value; }
        }

        public Byte FutureUse_byte_4
        {
            get { return Byte42_FutureUse_byte_4; }
            set { Byte42_FutureUse_byte_4 = value; }
        }

        public Byte FutureUse_byte_5
        {
            get { return Byte43_FutureUse_byte_5; }
            set { Byte43_FutureUse_byte_5 = value; }
        }

        public Byte FutureUse_byte_6
        {
            get { return Byte44_FutureUse_byte_6; }
            set { Byte44_FutureUse_byte_6 = value; }
        }

        public Byte FutureUse_byte_7
        {
            get { return Byte45_FutureUse_byte_7; }
            set { Byte45_FutureUse_byte_7 = value; }
        }

        /// <summary>
        /// The field order must match FillFromByteData exactly. The last reserved byte goes to
        /// offset 45.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            writer.Write(RFNM_Type_and_SNR);
            writer.Write(RF_SYNC);
            writer.Write(KY_RFNM_PUB);
            writer.Write(FutureUse_byte_1);
            writer.Write(FutureUse_byte_2);
            writer.Write(FutureUse_byte_3);
            writer.Write(FutureUse_byte_4);
            writer.Write(FutureUse_byte_5);
            writer.Write(FutureUse_byte_6);
            writer.Write(FutureUse_byte_7);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // A short read fails in the setter. If ReadBytes(5) returned 3 bytes, the setter would
            // throw with a message ending in "not 3" before RF_SYNC is read.
            RFNM_Type_and_SNR = reader.ReadBytes(5);
            RF_SYNC = reader.ReadBytes(2);
            KY_RFNM_PUB = reader.ReadBytes(32);
            FutureUse_byte_1 = reader.ReadByte();
            FutureUse_byte_2 = reader.ReadByte();
            FutureUse_byte_3 = reader.ReadByte();
            FutureUse_byte_4 = reader.ReadByte();
            FutureUse_byte_5 = reader.ReadByte();
            FutureUse_byte_6 = reader.ReadByte();
            FutureUse_byte_7 = reader.ReadByte();

            // Runs only after the last reserved byte, at offset 45, has been consumed.
            base.FillFromByteData(reader);
        }
    }
}
