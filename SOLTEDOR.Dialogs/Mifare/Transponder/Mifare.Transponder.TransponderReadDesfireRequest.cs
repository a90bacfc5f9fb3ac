using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    /// <summary>
    /// Read mifare desfire transponder
    /// </summary>
    public class TransponderReadDesfireRequest : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderReadDesfireRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // Defaults: a fixed application id, file 0 at offset 0 with length 0, type 0x09, a
            // zeroed UID and zeroed 16-byte keys.
            AID = new byte[] { 0xF5, 0x33, 0x5F };
            FileNo = 0x00;
            FileOffset = 0x00;
            DataLength = 0x00;
            TransponderType = 0x09;
            UID = new byte[7];
            KEY_USE = 0x00;
            TransponderKey = new byte[16];
            DataAESKey = new byte[16];
        }

        /// <summary>
        /// Application identifier
        /// </summary>
        public byte[] AID { get; set; }
        /// <summary>
        /// File number
        /// </summary>
        public byte FileNo { get; set; }
        /// <summary>
        /// FileOffset takes two bytes on the wire, while DataLength takes one, so a single read
        /// returns at most 255 bytes.
        /// </summary>
        public ushort FileOffset { get; set; }
        public byte DataLength { get; set; }
        /// <summary>
        /// Transponder type
        /// </summary>
        public byte TransponderType { get; set; }
        /// <summary>
        /// Transponder UID
        /// </summary>
        public byte[] UID { get; set; }
        /// <summary>
        /// Key use parameter (Transponder key number (Desfire), Sequence number 1..8 or 1/2 during mutual authentication with DataAESKey)
        /// </summary>
        public byte KEY_USE { get; set; }
        /// <summary>
        /// KeyNumber is not set in the constructor and goes out right after KEY_USE.
        /// </summary>
        public byte KeyNumber { get; set; }
        /// <summary>
        /// AES key for authentification
        /// </summary>
        public byte[] TransponderKey { get; set; }
        /// <summary>
        /// Data AES key secured with TransponderKey
        /// </summary>
        public byte[] DataAESKey { get; set; }

        /// <summary>
        /// The payload is 3+1+2+1+1+7+1+1+16+16 = 49 bytes with the default array sizes.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(AID);//[3]
            writer.Write(FileNo);
            writer.Write(FileOffset);
            writer.Write(DataLength);
            writer.Write(TransponderType);
            writer.Write(UID);//[7]
            writer.Write(KEY_USE);
            writer.Write(KeyNumber);
            writer.Write(TransponderKey);//[16]
            writer.Write(DataAESKey);//[16]
        }

        /// <summary>
        /// This parse mirrors BuildByteData field for field and has no status byte.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            AID = reader.ReadBytes(3);
            FileNo = reader.ReadByte();
            FileOffset = reader.ReadUInt16();
            DataLength = reader.ReadByte();
            TransponderType = reader.ReadByte();
            UID = reader.ReadBytes(7);
            KEY_USE = reader.ReadByte();
            KeyNumber = reader.ReadByte();
            TransponderKey = reader.ReadBytes(16);
            DataAESKey = reader.ReadBytes(16);
        }

        /// <summary>
        /// Dialog command byte
        /// </summary>
        public static new byte DialogCommand = 0xEA;
    }
}
