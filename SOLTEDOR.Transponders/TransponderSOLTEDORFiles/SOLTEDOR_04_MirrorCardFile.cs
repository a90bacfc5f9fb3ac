/*
 * Mirror card file of 254 data bytes followed by a 2-byte CRC16. The data bytes are: version,
 * 3-byte HR number, 8-byte transponder (type and 7-byte UID), auth mode, 3-byte valid-from, 3-byte
 * valid-to, week schedule, SF byte, SPS and 232 reserved bytes. BuildByteDataWithoutCrc lays these
 * out, and the inherited BuildByteData appends a checksum computed over them. FillFromByteData
 * reads the same fields, then lets the base read the trailing CRC without recomputing or comparing
 * it.
 */
using SOLTEDOR.Transponders.Helper;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDOR_04_MirrorCardFile : TransponderFileWithChecksum
    {
        private byte Byte00_Version;
        private byte[] Byte01_to_Byte03_HR_Number; // HR Number (3 Byte)
        private Transponder Byte04_to_Byte11_FileTransponder; // own Transponder format Type + UID
        private byte Byte12_AuthMode;
        private byte[] Byte13_to_Byte15_Valid_From;
        private byte[] Byte16_to_Byte18_ValidTo;
        private byte Byte19_Week_Shedule;
        private byte Byte20_SF_Byte;
        private byte Byte21_SPS;
        private byte[] Byte22_to_Byte253_FutureUse;


        public SOLTEDOR_04_MirrorCardFile(Transponder transponder)
        {
            this.Version = 0;
            this.HR_Number = new byte[3];
            // The transponder is kept by reference, and FillFromByteData reads into this same
            // instance. It must therefore be non-null, and the caller's object changes on every
            // read.
            this.FileTransponder = transponder;
            this.AuthMode = 0B10100000;
            this.Valid_From = new byte[3];
            this.Valid_To = new byte[3] { 0xFF, 0xFF, 0xFF };
            this.Week_Shedule = 0;
            this.SF_Byte = 0;
            this.SPS = 0;
            // 232 bytes pad the file out to byte 253.
            this.FutureUse = new byte[232];
        }

        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            writer.Write(Version);
            writer.Write(HR_Number);
            // The transponder is written here as a type byte then the UID, while FillFromByteData
            // delegates to Transponder.FillFromByteData; both must keep that order or every later
            // offset shifts.
            writer.Write((byte)FileTransponder.TypeIdentifier);
            writer.Write(FileTransponder.UID);
            writer.Write(AuthMode);
            // Valid_From and Valid_To go through the same helper again on read, so writing and
            // then reading returns them in their original in-memory order.
            writer.Write(TransponderHelpers.CreateInvertByteArray(Valid_From));
            writer.Write(TransponderHelpers.CreateInvertByteArray(Valid_To));
            writer.Write(Week_Shedule);
            writer.Write(SF_Byte);
            writer.Write(SPS);
            // No CRC is written here; the inherited BuildByteData appends it after these 254 bytes
            // and computes it from exactly them.
            writer.Write(FutureUse);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Version = reader.ReadByte();
            this.HR_Number = reader.ReadBytes(3);
            // Type and UID are parsed by the existing FileTransponder instance rather than by a
            // new object.
            this.FileTransponder.FillFromByteData(reader);
            this.AuthMode = reader.ReadByte();
            // The dates are stored byte-reversed on the card, as BuildByteDataWithoutCrc writes them.
            this.Valid_From = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(3));
            this.Valid_To = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(3));
            this.Week_Shedule = reader.ReadByte();
            this.SF_Byte = reader.ReadByte();
            this.SPS = reader.ReadByte();
            this.FutureUse = reader.ReadBytes(232);
            // Must come last: the base reads the 2 CRC bytes that follow the 254 data bytes and
            // stores them in CRC16 without checking them against the data.
            base.FillFromByteData(reader);
        }






        public byte Version
        {
            get { return Byte00_Version; }
            set { Byte00_Version = value; }
        }

        public byte[] HR_Number
        {
            get
            {
                return Byte01_to_Byte03_HR_Number;
            }

            set
            {
                // Fixed lengths keep every later field at its offset. A wrong length, including a
                // short read during FillFromByteData, throws ArgumentOutOfRangeException.
                if (value.Length != 3)
                    throw new ArgumentOutOfRangeException("value", "HR_Number length must by 3 not " + value.Length.ToString());
                Byte01_to_Byte03_HR_Number = value;
            }
        }

        public Transponder FileTransponder
        {
            get
            {
                return Byte04_to_Byte11_FileTransponder;
            }

            set
            {
                Byte04_to_Byte11_FileTransponder = value;
            }
        }

        public byte AuthMode
        {
            get
            {
                return Byte12_AuthMode;
            }

            set
            {
                Byte12_AuthMode = value;
            }
        }

        public byte[] Valid_From
        {
            get
            {
                return Byte13_to_Byte15_Valid_From;
            }

            set
            {
                if (value.Length != 3)
                    throw new ArgumentOutOfRangeException("value", "Valid_From length must by 3 not " + value.Length.ToString());
                Byte13_to_Byte15_Valid_From = value;
            }
        }

        public byte[] Valid_To
        {
            get
            {
                return Byte16_to_Byte18_ValidTo;
            }

            set
            {
                if (value.Length != 3)
                    throw new ArgumentOutOfRangeException("value", "Valid_To length must by 3 not " + value.Length.ToString());
                Byte16_to_Byte18_ValidTo = value;
            }
        }

        public byte Week_Shedule
        {
            get
            {
                return Byte19_Week_Shedule;
            }

            set
            {
                Byte19_Week_Shedule = value;
            }
        }

        public byte SF_Byte
        {
            get
            {
                return Byte20_SF_Byte;
            }

            set
            {
                Byte20_SF_Byte = value;
            }
        }

        public byte SPS
        {
            get
            {
                return Byte21_SPS;
            }

            set
            {
                Byte21_SPS = value;
            }
        }

        public byte[] FutureUse
        {
            get
            {
                return Byte22_to_Byte253_FutureUse;
            }

            set
            {
                // Exactly 232 bytes keep the data part at 254 bytes, so the CRC falls at bytes 254
                // and 255.
                if (value.Length != 232)
                    throw new ArgumentOutOfRangeException("value", "FutureUse length must by 232 not " + value.Length.ToString());
                Byte22_to_Byte253_FutureUse = value;
            }
        }

    }
}
