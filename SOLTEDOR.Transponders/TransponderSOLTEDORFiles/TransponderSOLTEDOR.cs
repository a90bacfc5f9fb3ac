/*
 * Defines three fixed-layout transponder file records, each a TransponderFileWithChecksum that
 * turns its fields into a byte sequence and back. Every record overrides BuildByteDataWithoutCrc,
 * which writes its fields in layout order through a SoltedorBinaryWriter. It also overrides
 * FillFromByteData, which reads the fields back in that same order from a SoltedorBinaryReader and
 * then hands the reader on to the base class. Each array-valued field goes through a property
 * setter that rejects any array of the wrong width, so such fields only ever hold arrays of their
 * layout's widths. The firmware update record also computes a CRC32 over its middle block while
 * writing and stores it in its own field. The master card record lets a Transponder object read
 * and write its first part.
 */
using System;
using System.IO;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Enums;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// Firmware update record of 142 bytes, as traced from the widths read in FillFromByteData:
    /// four 2-byte fields at bytes 0 to 7, a 100-byte block at bytes 8 to 107, that block's CRC32
    /// at 108 to 111, and 30 bytes at 112 to 141 (8 + 100 + 4 + 30 = 142).
    /// </summary>
    public class SOLTEDOR_03_FWUpdateFile : TransponderFileWithChecksum
    {

        /// <summary>
        /// Backing fields are named by their byte offsets in the record, and those offsets agree
        /// with the order and widths used by both read and write methods; moving or resizing a
        /// field means changing both methods, the setter check and the constructor.
        /// </summary>
        private byte[] Byte00_to_Byte01_Reserved1;
        private byte[] Byte02_to_Byte03_BL_Activated;
        private byte[] Byte04_to_Byte05_FW_Already_Erased_Started;
        private byte[] Byte06_to_Byte07_FW_Already_Erased_Ok;
        private byte[] Byte08_to_Byte11_FW_Revision;
        private byte[] Byte12_to_Byte15_FW_Time;
        /// <summary>
        /// Eleven bytes, the only odd-width array here; together with the single byte FW_HW_Version
        /// at 27 it puts OFFSET at byte 28.
        /// </summary>
        private byte[] Byte16_to_Byte26_RND;
        private byte Byte27_FW_HW_Version;
        private byte[] Byte28_to_Byte31_OFFSET;
        private byte[] Byte32_to_Byte63_FW_Key;
        private byte[] Byte64_to_Byte67_FW_CRC32;
        private byte[] Byte68_to_Byte83_FW_Poly1305_XSALSA20_Signatur;
        private byte[] Byte84_to_Byte87_FW_Start;
        private byte[] Byte88_to_Byte91_FW_Length;
        private byte[] Byte92_to_Byte95_FW_Timeout;
        private byte[] Byte96_to_Byte99_FW_OBJECT_ID;
        private byte Byte100_BASE_CONFIG;
        private byte Byte101_CHANNR;
        private byte Byte102_FREQ2;
        private byte Byte103_FREQ1;
        private byte Byte104_FREQ0;
        private byte Byte105_MDMCFG4;
        private byte Byte106_MDMCFG3;
        private byte Byte107_DEVIATN;
        /// <summary>
        /// When writing, this is not independent data: BuildByteDataWithoutCrc overwrites it with
        /// the CRC32 of bytes 8 to 107, so any value set or read beforehand is replaced on the next
        /// build.
        /// </summary>
        private byte[] Byte108_to_Byte111_BL_Config_CRC32;
        private byte[] Byte112_to_Byte141_FutureUse;

        /// <summary>
        /// Gives every array its layout width, so a new record can be written without setting
        /// anything. The four leading 2-byte fields and the seven radio bytes CHANNR to DEVIATN
        /// start as 0xFF. FW_Start gets a fixed four-byte value, and everything else starts as
        /// zero.
        /// </summary>
        public SOLTEDOR_03_FWUpdateFile()
        {
            this.Reserved1 = new byte[] { 0xFF, 0xFF };
            this.BL_Activated = new byte[] { 0xFF, 0xFF };
            this.FW_Already_Erased_Started = new byte[] { 0xFF, 0xFF };
            this.FW_Already_Erased_Ok = new byte[] { 0xFF, 0xFF };
            this.FW_Revision = new byte[4];
            this.FW_Time = new byte[4];
            this.RND = new byte[11];
            this.FW_HW_Version = 0x00;
            this.OFFSET = new byte[4];
            this.FW_Key = new byte[32];
            this.FW_CRC32 = new byte[4];
            this.FW_Poly1305_XSALSA20_Signatur = new byte[16];
            this.FW_Start = new byte[] { 0x08, 0x00, 0x40, 0x00 };
            this.FW_Length = new byte[4];
            this.FW_Timeout = new byte[4];
            this.FW_OBJECT_ID = new byte[4];
            this.BASE_CONFIG = 0x00;
            this.CHANNR = 0xFF;
            this.FREQ2 = 0xFF;
            this.FREQ1 = 0xFF;
            this.FREQ0 = 0xFF;
            this.MDMCFG4 = 0xFF;
            this.MDMCFG3 = 0xFF;
            this.DEVIATN = 0xFF;
            // Placeholder of the right width only; it is replaced by the computed checksum in
            // BuildByteDataWithoutCrc.
            this.BL_Config_CRC32 = new byte[4];
            this.FutureUse = new byte[30];

        }

        /// <summary>
        /// Writes the record in layout order. The first 8 bytes go straight to writer. Bytes 8 to
        /// 107 are first assembled in a separate MemoryStream, so the very same bytes can be both
        /// written and checksummed. The CRC32 follows, and the 30 FutureUse bytes end the record.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Reserved1);
            writer.Write(this.BL_Activated);
            writer.Write(this.FW_Already_Erased_Started);
            writer.Write(this.FW_Already_Erased_Ok);
            //Write Block1 and calculate CRC32
            byte[] ByteBlock1 = null;
            // Separate buffer for the block, because the checksum must cover exactly these 100
            // bytes and not the leading flags or FutureUse.
            System.IO.MemoryStream msBlock1 = new System.IO.MemoryStream();
            // Disposing blockwriter also closes msBlock1; ToArray has already copied the bytes out
            // by then, so nothing is lost.
            using (System.IO.BinaryWriter blockwriter = new System.IO.BinaryWriter(msBlock1))
            {
                blockwriter.Write(this.FW_Revision);
                blockwriter.Write(this.FW_Time);
                blockwriter.Write(this.RND);
                // BinaryWriter.Write(byte) writes a single byte, so FW_HW_Version takes one
                // position, and OFFSET starts at byte 28 of the record.
                blockwriter.Write(this.FW_HW_Version);
                blockwriter.Write(this.OFFSET);
                blockwriter.Write(this.FW_Key);
                blockwriter.Write(this.FW_CRC32);
                blockwriter.Write(this.FW_Poly1305_XSALSA20_Signatur);
                blockwriter.Write(this.FW_Start);
                blockwriter.Write(this.FW_Length);
                blockwriter.Write(this.FW_Timeout);
                blockwriter.Write(this.FW_OBJECT_ID);

                // The eight single-byte fields from BASE_CONFIG to DEVIATN close the block; they
                // are inside the checksum, so changing any of them changes BL_Config_CRC32.
                blockwriter.Write(this.BASE_CONFIG);
                blockwriter.Write(this.CHANNR);
                blockwriter.Write(this.FREQ2);
                blockwriter.Write(this.FREQ1);
                blockwriter.Write(this.FREQ0);
                blockwriter.Write(this.MDMCFG4);
                blockwriter.Write(this.MDMCFG3);                
                blockwriter.Write(this.DEVIATN);
                // Flush so every written byte has reached msBlock1 before ToArray copies the
                // stream's contents.
                blockwriter.Flush();

                // ToArray returns a new array of exactly the bytes written: 92 from the arrays (4
                // + 4 + 11 + 4 + 32 + 4 + 16 + 4 × 4 + 1 for FW_HW_Version) plus the 8 single
                // bytes, which is 100 in total.
                ByteBlock1 = msBlock1.ToArray();
                msBlock1 = null;
            }
            // The block must be written before its checksum, because the CRC32 sits at bytes 108
            // to 111, right after it.
            writer.Write(ByteBlock1);
            // The checksum is taken over the same ByteBlock1 that was just written. It is stored
            // through the BL_Config_CRC32 setter, which throws unless the result has 4 bytes, and
            // the property keeps this value after the build.
            this.BL_Config_CRC32 = CRC16_32.CRC32_ComputeChecksumBytes(ByteBlock1);
            writer.Write(this.BL_Config_CRC32);

            writer.Write(this.FutureUse);
        }

        /// <summary>
        /// Reads the fields in the exact order and widths that BuildByteDataWithoutCrc writes them,
        /// 142 bytes in all. Every array goes through its setter, so a short array from ReadBytes
        /// ends in ArgumentOutOfRangeException, with the fields before it already replaced.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Reserved1 = reader.ReadBytes(2);
            this.BL_Activated = reader.ReadBytes(2);
            this.FW_Already_Erased_Started = reader.ReadBytes(2);
            this.FW_Already_Erased_Ok = reader.ReadBytes(2);
            this.FW_Revision = reader.ReadBytes(4);
            this.FW_Time = reader.ReadBytes(4);
            this.RND = reader.ReadBytes(11);
            this.FW_HW_Version = reader.ReadByte();
            this.OFFSET = reader.ReadBytes(4);
            this.FW_Key = reader.ReadBytes(32);
            this.FW_CRC32 = reader.ReadBytes(4);
            this.FW_Poly1305_XSALSA20_Signatur = reader.ReadBytes(16);
            this.FW_Start = reader.ReadBytes(4);
            this.FW_Length = reader.ReadBytes(4);
            this.FW_Timeout = reader.ReadBytes(4);
            this.FW_OBJECT_ID = reader.ReadBytes(4);
            this.BASE_CONFIG = reader.ReadByte();
            this.CHANNR = reader.ReadByte();
            this.FREQ2 = reader.ReadByte();
            this.FREQ1 = reader.ReadByte();
            this.FREQ0 = reader.ReadByte();
            this.MDMCFG4 = reader.ReadByte();
            this.MDMCFG3 = reader.ReadByte();
            this.DEVIATN = reader.ReadByte();
            // Kept as read; it is recomputed from the block fields on the next
            // BuildByteDataWithoutCrc.
            this.BL_Config_CRC32 = reader.ReadBytes(4);
            this.FutureUse = reader.ReadBytes(30);
            // Must stay last, because the base class continues from the reader position just after
            // FutureUse.
            base.FillFromByteData(reader);
        }

        /// <summary>
        /// Each array property stores and returns the caller's array itself, without copying it.
        /// Changing an array's contents after setting or getting it therefore changes the record.
        /// The setter accepts only the exact layout width, here 2, and a null array fails on
        /// value.Length before anything is stored.
        /// </summary>
        public byte[] Reserved1
        {
            get { return Byte00_to_Byte01_Reserved1; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "Reserved1 length must by 2 not " + value.Length.ToString());
                } Byte00_to_Byte01_Reserved1 = value;
            }
        }
        public byte[] BL_Activated
        {
            get { return Byte02_to_Byte03_BL_Activated; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "BL_Activated length must by 2 not " + value.Length.ToString());
                } Byte02_to_Byte03_BL_Activated = value;
            }
        }
        public byte[] FW_Already_Erased_Started
        {
            get { return Byte04_to_Byte05_FW_Already_Erased_Started; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Already_Erased_Started length must by 2 not " + value.Length.ToString());
                } Byte04_to_Byte05_FW_Already_Erased_Started = value;
            }
        }
        public byte[] FW_Already_Erased_Ok
        {
            get { return Byte06_to_Byte07_FW_Already_Erased_Ok; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Already_Erased_Ok length must by 2 not " + value.Length.ToString());
                } Byte06_to_Byte07_FW_Already_Erased_Ok = value;
            }
        }
        public byte[] FW_Revision
        {
            get { return Byte08_to_Byte11_FW_Revision; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Revision length must by 4 not " + value.Length.ToString());
                } Byte08_to_Byte11_FW_Revision = value;
            }
        }
        public byte[] FW_Time
        {
            get { return Byte12_to_Byte15_FW_Time; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Time length must by 4 not " + value.Length.ToString());
                } Byte12_to_Byte15_FW_Time = value;
            }
        }
        public byte[] RND
        {
            get { return Byte16_to_Byte26_RND; }
            set
            {
                if (value.Length != 11)
                {
                    throw new ArgumentOutOfRangeException("value", "RND length must by 11 not " + value.Length.ToString());
                } Byte16_to_Byte26_RND = value;
            }
        }
        /// <summary>
        /// Single-byte fields have no check: any value from 0 to 255 is accepted and written as one
        /// byte.
        /// </summary>
        public byte FW_HW_Version
        {
            get { return Byte27_FW_HW_Version; }
            set { Byte27_FW_HW_Version = value; }
        }
        public byte[] OFFSET
        {
            get { return Byte28_to_Byte31_OFFSET; }

            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "OFFSET length must by 4 not " + value.Length.ToString());
                } Byte28_to_Byte31_OFFSET = value;
            }
        }
        public byte[] FW_Key
        {
            get { return Byte32_to_Byte63_FW_Key; }
            set
            {
                if (value.Length != 32)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Key length must by 32 not " + value.Length.ToString());
                } Byte32_to_Byte63_FW_Key = value;
            }
        }
        public byte[] FW_CRC32
        {
            get { return Byte64_to_Byte67_FW_CRC32; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_CRC32 length must by 4 not " + value.Length.ToString());
                } Byte64_to_Byte67_FW_CRC32 = value;
            }
        }
        public byte[] FW_Poly1305_XSALSA20_Signatur
        {
            get { return Byte68_to_Byte83_FW_Poly1305_XSALSA20_Signatur; }
            set
            {
                if (value.Length != 16)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Poly1305_XSALSA20_Signatur length must by 16 not " + value.Length.ToString());
                } Byte68_to_Byte83_FW_Poly1305_XSALSA20_Signatur = value;
            }
        }
        public byte[] FW_Start
        {
            get { return Byte84_to_Byte87_FW_Start; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Start length must by 4 not " + value.Length.ToString());
                } Byte84_to_Byte87_FW_Start = value;
            }
        }
        public byte[] FW_Length
        {
            get { return Byte88_to_Byte91_FW_Length; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Length length must by 4 not " + value.Length.ToString());
                } Byte88_to_Byte91_FW_Length = value;
            }
        }
        public byte[] FW_Timeout
        {
            get { return Byte92_to_Byte95_FW_Timeout; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_Timeout length must by 4 not " + value.Length.ToString());
                } Byte92_to_Byte95_FW_Timeout = value;
            }
        }
        public byte[] FW_OBJECT_ID
        {
            get { return Byte96_to_Byte99_FW_OBJECT_ID; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "FW_OBJECT_ID length must by 4 not " + value.Length.ToString());
                } Byte96_to_Byte99_FW_OBJECT_ID = value;
            }
        }
        /// <summary>
        /// Starts at 0x00 in the constructor, unlike the seven radio bytes after it, which start at
        /// 0xFF.
        /// </summary>
        public byte BASE_CONFIG
        {
            get { return Byte100_BASE_CONFIG; }
            set { Byte100_BASE_CONFIG = value; }
        }
        public byte CHANNR
        {
            get { return Byte101_CHANNR; }
            set { Byte101_CHANNR = value; }
        }
        public byte FREQ2
        {
            get { return Byte102_FREQ2; }
            set { Byte102_FREQ2 = value; }
        }
        public byte FREQ1
        {
            get { return Byte103_FREQ1; }
            set { Byte103_FREQ1 = value; }
        }
        public byte FREQ0
        {
            get { return Byte104_FREQ0; }
            set { Byte104_FREQ0 = value; }
        }
        public byte MDMCFG4
        {
            get { return Byte105_MDMCFG4; }
            set { Byte105_MDMCFG4 = value; }
        }
        public byte MDMCFG3
        {
            get { return Byte106_MDMCFG3; }
            set { Byte106_MDMCFG3 = value; }
        }
        public byte DEVIATN
        {
            get { return Byte107_DEVIATN; }
            set { Byte107_DEVIATN = value; }
        }
        /// <summary>
        /// This setter also receives the computed checksum during BuildByteDataWithoutCrc, so its
        /// width check applies to the CRC helper's result as well.
        /// </summary>
        public byte[] BL_Config_CRC32
        {
            get { return Byte108_to_Byte111_BL_Config_CRC32; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "BL_Config_CRC32 length must by 4 not " + value.Length.ToString());
                } Byte108_to_Byte111_BL_Config_CRC32 = value;
            }
        }
        /// <summary>
        /// Written after the checksum, so its contents never affect BL_Config_CRC32.
        /// </summary>
        public byte[] FutureUse
        {
            get { return Byte112_to_Byte141_FutureUse; }
            set
            {
                if (value.Length != 30)
                {
                    throw new ArgumentOutOfRangeException("value", "FutureUse length must by 30 not " + value.Length.ToString());
                } Byte112_to_Byte141_FutureUse = value;
            }
        }
    }

    /// <summary>
    /// Online record of 254 bytes, laid out as 5 + 2 + 1 + 32 + 32 + 4 × 4 + 4 + 2 + 64 + 96. It
    /// has no checksum of its own inside the body; its field order and widths are shared by
    /// BuildByteDataWithoutCrc, FillFromByteData and the setters.
    /// </summary>
    public class SOLTEDOR_02_RFOnlineFile : TransponderFileWithChecksum
    {
        private byte[] Byte00_to_Byte04_RFNM_TYP_SNR;
        private byte[] Byte05_to_Byte06_SYNC_WORD;
        private byte Byte07_RF_CHANNEL;
        private byte[] Byte08_to_Byte39_KEY_RFNM_PUB;
        private byte[] Byte40_to_Byte71_DeviceAuthSharedkey;
        private byte[] Byte72_to_Byte75_AliveDiffTimeRFNM;
        private byte[] Byte76_to_Byte79_AliveOffsetTimeRFNM;
        private byte[] Byte80_to_Byte83_AliveDiffTimeDevice;
        private byte[] Byte84_to_Byte87_AliveOffsetTimeDevice;
        private byte[] Byte88_to_Byte91_SL_IP;
        private byte[] Byte92_to_Byte93_SL_Port;
        /// <summary>
        /// Covers 64 bytes, 94 to 157, matching the ReadBytes(64) in FillFromByteData.
        /// </summary>
        private byte[] Byte94_1to_Byte157_SL_Name;
        private byte[] Byte158_to_Byte253_FutureUse;

        /// <summary>
        /// Every array starts zero-filled at its layout width and RF_CHANNEL starts at 0, so a
        /// fresh record writes 254 zero bytes for its own fields.
        /// </summary>
        public SOLTEDOR_02_RFOnlineFile()
        {
            this.RFNM_TYP_SNR = new byte[5];
            this.SYNC_WORD = new byte[2];
            this.RF_CHANNEL = 0;
            this.KEY_RFNM_PUB = new byte[32];
            this.DeviceAuthSharedkey = new byte[32];
            this.AliveDiffTimeRFNM = new byte[4];
            this.AliveOffsetTimeRFNM = new byte[4];
            this.AliveDiffTimeDevice = new byte[4];
            this.AliveOffsetTimeDevice = new byte[4];
            this.SL_IP = new byte[4];
            this.SL_Port = new byte[2];
            this.SL_Name = new byte[64];
            this.FutureUse = new byte[96];
        }        

        /// <summary>
        /// Writes straight to writer in the same order that FillFromByteData reads. RF_CHANNEL is
        /// the single byte between SYNC_WORD and KEY_RFNM_PUB, matching the ReadByte on the reading
        /// side.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            writer.Write(this.RFNM_TYP_SNR);
            writer.Write(this.SYNC_WORD);
            writer.Write(this.RF_CHANNEL);
            writer.Write(this.KEY_RFNM_PUB);
            writer.Write(this.DeviceAuthSharedkey);
            writer.Write(this.AliveDiffTimeRFNM);
            writer.Write(this.AliveOffsetTimeRFNM);
            writer.Write(this.AliveDiffTimeDevice);
            writer.Write(this.AliveOffsetTimeDevice);

            writer.Write(this.SL_IP);
            writer.Write(this.SL_Port);
            writer.Write(this.SL_Name);

            writer.Write(this.FutureUse);                          
        }

        /// <summary>
        /// Reads 254 bytes in write order, then gives the reader to the base class. A short array
        /// from ReadBytes makes its setter throw, leaving the earlier fields already replaced.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.RFNM_TYP_SNR = reader.ReadBytes(5);
            this.SYNC_WORD = reader.ReadBytes(2);
            this.RF_CHANNEL = reader.ReadByte();
            this.KEY_RFNM_PUB = reader.ReadBytes(32);
            this.DeviceAuthSharedkey = reader.ReadBytes(32);
            this.AliveDiffTimeRFNM = reader.ReadBytes(4);
            this.AliveOffsetTimeRFNM = reader.ReadBytes(4);
            this.AliveDiffTimeDevice = reader.ReadBytes(4);
            this.AliveOffsetTimeDevice = reader.ReadBytes(4);

            this.SL_IP = reader.ReadBytes(4);
            this.SL_Port = reader.ReadBytes(2);
            this.SL_Name = reader.ReadBytes(64);

            this.FutureUse = reader.ReadBytes(96);
            base.FillFromByteData(reader);
        }

        
       /// <summary>
       /// The only 5-byte field; like the others, it keeps the given array without copying it.
       /// </summary>
       public byte[] RFNM_TYP_SNR
        {
            get { return Byte00_to_Byte04_RFNM_TYP_SNR; }
            set
            {
                if (value.Length != 5)
                {
                    throw new ArgumentOutOfRangeException("value", "RFNM_TYP_SNR length must by 5 not " + value.Length.ToString());
                } Byte00_to_Byte04_RFNM_TYP_SNR = value;
            }
        }
        public byte[] SYNC_WORD
        {
            get { return Byte05_to_Byte06_SYNC_WORD; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "SYNC_WORD length must by 2 not " + value.Length.ToString());
                } Byte05_to_Byte06_SYNC_WORD = value;
            }
        }
        public byte RF_CHANNEL
        {
            get { return Byte07_RF_CHANNEL; }
            set { Byte07_RF_CHANNEL = value; }
        }
        public byte[] KEY_RFNM_PUB
        {
            get { return Byte08_to_Byte39_KEY_RFNM_PUB; }
            set
            {
                if (value.Length != 32)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_RFNM_PUB length must by 32 not " + value.Length.ToString());
                } Byte08_to_Byte39_KEY_RFNM_PUB = value;
            }
        }
        public byte[] DeviceAuthSharedkey
        {
            get { return Byte40_to_Byte71_DeviceAuthSharedkey; }
            set
            {
                if (value.Length != 32)
                {
                    throw new ArgumentOutOfRangeException("value", "DeviceAuthSharedkey length must by 32 not " + value.Length.ToString());
                } Byte40_to_Byte71_DeviceAuthSharedkey = value;
            }
        }
        public byte[] AliveDiffTimeRFNM
        {
            get { return Byte72_to_Byte75_AliveDiffTimeRFNM; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "AliveDiffTimeRFNM length must by 4 not " + value.Length.ToString());
                } Byte72_to_Byte75_AliveDiffTimeRFNM = value;
            }
        }
        public byte[] AliveOffsetTimeRFNM
        {
            get { return Byte76_to_Byte79_AliveOffsetTimeRFNM; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "AliveOffsetTimeRFNM length must by 4 not " + value.Length.ToString());
                } Byte76_to_Byte79_AliveOffsetTimeRFNM = value;
            }
        }
        public byte[] AliveDiffTimeDevice
        {
            get { return Byte80_to_Byte83_AliveDiffTimeDevice; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "AliveDiffTimeDevice length must by 4 not " + value.Length.ToString());
                } Byte80_to_Byte83_AliveDiffTimeDevice = value;
            }
        }
        public byte[] AliveOffsetTimeDevice
        {
            get { return Byte84_to_Byte87_AliveOffsetTimeDevice; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "AliveOffsetTimeDevice length must by 4 not " + value.Length.ToString());
                } Byte84_to_Byte87_AliveOffsetTimeDevice = value;
            }
        }

        /// <summary>
        /// SL_IP and SL_Port are raw 4-byte and 2-byte arrays, written exactly as given; no byte
        /// order is applied to them here.
        /// </summary>
        public byte[] SL_IP
        {
            get { return Byte88_to_Byte91_SL_IP; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "SL_IP length must by 4 not " + value.Length.ToString());
                } Byte88_to_Byte91_SL_IP = value;
            }
        }
        public byte[] SL_Port
        {
            get { return Byte92_to_Byte93_SL_Port; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "SL_Port length must by 2 not " + value.Length.ToString());
                } Byte92_to_Byte93_SL_Port = value;
            }
        }
        public byte[] SL_Name
        {
            get { return Byte94_1to_Byte157_SL_Name; }
            set
            {
                if (value.Length != 64)
                {
                    throw new ArgumentOutOfRangeException("value", "SL_Name length must by 64 not " + value.Length.ToString());
                } Byte94_1to_Byte157_SL_Name = value;
            }
        }

        /// <summary>
        /// The 96-byte FutureUse is the record's last field, so the base class's read starts right
        /// after it.
        /// </summary>
        public byte[] FutureUse
        {
            get { return Byte158_to_Byte253_FutureUse; }
            set
            {
                if (value.Length != 96)
                {
                    throw new ArgumentOutOfRangeException("value", "FutureUse length must by 96 not " + value.Length.ToString());
                } Byte158_to_Byte253_FutureUse = value;
            }
        }
    }

    /// <summary>
    /// Master card record. A Transponder writes and reads its own part first, followed by seven
    /// byte arrays of 4, 32, 32, 24, 16, 24 and 2 bytes (134 in all); the field names count these
    /// from byte 8 onward.
    /// </summary>
    public class SOLTEDOR_01_MasterCardFile : TransponderFileWithChecksum
    {
        /// <summary>
        /// Holds the very object passed to the constructor; all reads and writes go through that
        /// object, not a copy.
        /// </summary>
        private Transponder Byte00_to_Byte07_FileTransponder;
        private byte[] Byte08_to_Byte11_ObjectID;
        private byte[] Byte12_to_Byte43_KEY_SM_PUB;
        private byte[] Byte44_to_Byte75_KEY_SM_PRV;
        private byte[] Byte76_to_Byte99_KEY_MF_R_MK;
        private byte[] Byte100_to_Byte115_KEY_TAG_OBJ_RW;
        private byte[] Byte116_to_Byte139_KEY_MF_R_HDAC;
        private byte[] Byte140_to_Byte141_TTransponderSearchProg;
       

        /// <summary>
        /// The transponder argument is stored as given, and each array starts zero-filled at its
        /// layout width. If the argument is null, both BuildByteDataWithoutCrc and FillFromByteData
        /// fail at their first call through it.
        /// </summary>
        public SOLTEDOR_01_MasterCardFile(Transponder transponder)
        {
            this.FileTransonder = transponder;
            this.ObjectID = new byte[4];
            this.KEY_SM_PUB = new byte[32];
            this.KEY_SM_PRV = new byte[32];
            this.KEY_MF_R_MK = new byte[24];
            this.KEY_TAG_OBJ_RW = new byte[16];
            this.KEY_MF_R_HDAC = new byte[24];
            this.TTransponderSearchProg = new byte[2];
           
        }

        /// <summary>
        /// Transponder.BuildByteData writes into the same writer first, so its output comes before
        /// ObjectID. The arrays then follow in the order FillFromByteData reads them.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            this.FileTransonder.BuildByteData(writer);
            writer.Write(this.ObjectID);
            writer.Write(this.KEY_SM_PUB);
            writer.Write(this.KEY_SM_PRV);
            writer.Write(this.KEY_MF_R_MK);
            writer.Write(this.KEY_TAG_OBJ_RW);
            writer.Write(this.KEY_MF_R_HDAC);
            writer.Write(this.TTransponderSearchProg);
            
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Fills the existing Transponder in place from the same reader, moving the reader past
            // the transponder's bytes before ObjectID is read. Any caller holding that Transponder
            // sees the new values.
            this.FileTransonder.FillFromByteData(reader);
            this.ObjectID = reader.ReadBytes(4);
            this.KEY_SM_PUB = reader.ReadBytes(32);
            this.KEY_SM_PRV = reader.ReadBytes(32);
            this.KEY_MF_R_MK = reader.ReadBytes(24);
            this.KEY_TAG_OBJ_RW = reader.ReadBytes(16);
            this.KEY_MF_R_HDAC = reader.ReadBytes(24);
            this.TTransponderSearchProg = reader.ReadBytes(2);
            // Must remain after the last field, so the base class reads from the position just
            // past TTransponderSearchProg.
            base.FillFromByteData(reader);
        }

        /// <summary>
        /// The setter has no check; replacing the object changes which Transponder later reads and
        /// writes use.
        /// </summary>
        public Transponder FileTransonder
        {
            get { return Byte00_to_Byte07_FileTransponder; }
            set { Byte00_to_Byte07_FileTransponder = value; }
        }

        /// <summary>
        /// Same width rule as every array property here: 4 bytes exactly, stored without copying.
        /// </summary>
        public byte[] ObjectID
        {
            get { return Byte08_to_Byte11_ObjectID; }
            set
            {
                if (value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "ObjectID length must by 4 not " + value.Length.ToString());
                } Byte08_to_Byte11_ObjectID = value;
            }
        }
        public byte[] KEY_SM_PUB
        {
            get { return Byte12_to_Byte43_KEY_SM_PUB; }
            set
            {
                if (value.Length != 32)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_SM_PUB length must by 32 not " + value.Length.ToString());
                } Byte12_to_Byte43_KEY_SM_PUB = value;
            }
        }
        public byte[] KEY_SM_PRV
        {
            get { return Byte44_to_Byte75_KEY_SM_PRV; }
            set
            {
                if (value.Length != 32)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_SM_PRV length must by 32 not " + value.Length.ToString());
                } Byte44_to_Byte75_KEY_SM_PRV = value;
            }
        }
        public byte[] KEY_MF_R_MK
        {
            get { return Byte76_to_Byte99_KEY_MF_R_MK; }
            set
            {
                if (value.Length != 24)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_MF_R_MK length must by 24 not " + value.Length.ToString());
                } Byte76_to_Byte99_KEY_MF_R_MK = value;
            }
        } 
        public byte[] KEY_TAG_OBJ_RW
        {
            get { return Byte100_to_Byte115_KEY_TAG_OBJ_RW; }
            set
            {
                if (value.Length != 16)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_TAG_OBJ_RW length must by 16 not " + value.Length.ToString());
                } Byte100_to_Byte115_KEY_TAG_OBJ_RW = value;
            }
        } 
        public byte[] KEY_MF_R_HDAC
        {
            get { return Byte116_to_Byte139_KEY_MF_R_HDAC; }
            set
            {
                if (value.Length != 24)
                {
                    throw new ArgumentOutOfRangeException("value", "KEY_MF_R_HDAC length must by 24 not " + value.Length.ToString());
                } Byte116_to_Byte139_KEY_MF_R_HDAC = value;
            }
        }
        /// <summary>
        /// The last field written and read before the base class's part, 2 bytes wide.
        /// </summary>
        public byte[] TTransponderSearchProg
        {
            get { return Byte140_to_Byte141_TTransponderSearchProg; }
            set
            {
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "TTransponderSearchProg length must by 2 not " + value.Length.ToString());
                } Byte140_to_Byte141_TTransponderSearchProg = value;
            }
        }
       }
}
