using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    /// <summary>
    /// Request to read files on mifare classic transponder
    /// </summary>
    public class TransponderReadClassicRequest : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderReadClassicRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // Defaults: sector 0, a fixed two-byte classic application id, zero block range, type
            // 0x09, a zeroed 7-byte UID, a 6-byte key and a 16-byte AES key.
            SectorNumber = 0x00;
            ClassicAID = new byte[] { 0x53, 0x35 };
            FileNo = 0x00;
            BlockOffset = 0x00;
            BlockCount = 0x00;
            TransponderType = 0x09;
            UID = new byte[7];
            KEY_USE = 0x00;
            Swap_KeyA_KeyB = 0x00;
            TransponderKey = new byte[6];
            DataAESKey = new byte[16];
        }

        /// <summary>
        /// Sector to read
        /// </summary>
        public byte SectorNumber { get; set; }
        /// <summary>
        /// Application ID for classic
        /// </summary>
        public byte[] ClassicAID { get; set; }
        /// <summary>
        /// File number
        /// </summary>
        public byte FileNo { get; set; }
        /// <summary>
        /// Block on sector to start
        /// </summary>
        public byte BlockOffset { get; set; }
        /// <summary>
        /// Number of blocks to read
        /// </summary>
        public byte BlockCount { get; set; }
        /// <summary>
        /// Transponder type
        /// </summary>
        public byte TransponderType { get; set; }
        /// <summary>
        /// Transponder UID
        /// </summary>
        public byte[] UID { get; set; }
        /// <summary>
        /// Key use (0x00 = AKey acc. Transp., 0x01 = BKey acc. transponder, other values masked to reader keys 1:1)
        /// </summary>
        public byte KEY_USE { get; set; }
        /// <summary>
        /// Mask key A and AKeyB to allow changing the SOLTEDOR reader read key easily
        /// </summary>
        public byte Swap_KeyA_KeyB { get; set; }
        /// <summary>
        /// Key A to use
        /// </summary>
        public byte[] TransponderKey { get; set; }
        /// <summary>
        /// AES key to encrypt data
        /// </summary>
        public byte[] DataAESKey { get; set; }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The payload is 1+2+1+1+1+1+7+1+1+6+16 = 38 bytes with the default array sizes.
            writer.Write(SectorNumber);
            writer.Write(ClassicAID);
            writer.Write(FileNo);
            writer.Write(BlockOffset);
            writer.Write(BlockCount);
            writer.Write(TransponderType);
            writer.Write(UID);
            writer.Write(KEY_USE);
            writer.Write(Swap_KeyA_KeyB);
            writer.Write(TransponderKey);
            writer.Write(DataAESKey);
        }

        /// <summary>
        /// This parse mirrors BuildByteData field for field and has no status byte.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SectorNumber = reader.ReadByte();
            ClassicAID = reader.ReadBytes(2);
            FileNo = reader.ReadByte();
            BlockOffset = reader.ReadByte();
            BlockCount = reader.ReadByte();
            TransponderType = reader.ReadByte();
            UID = reader.ReadBytes(7);
            KEY_USE = reader.ReadByte();
            Swap_KeyA_KeyB = reader.ReadByte();
            TransponderKey = reader.ReadBytes(6);
            DataAESKey = reader.ReadBytes(16);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xF0;
    }
}
