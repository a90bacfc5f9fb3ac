using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Dialog creating a classic (not desfire) transponder file
    /// </summary>
    public class TransponderCreateFileRequest : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderCreateFileRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // The default sizes are a 7-byte UID, a 3-byte application id and a 6-byte classic
            // key.
            TransponderUID = new byte[7];
            ApplicationID = new byte[3];
            KeyClassic = new byte[6];
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private TransponderCreateFileRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Transponder type (0x08 Mifare Classic 1k, 0x18 Mifare Classic 4k)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; }
        /// <summary>
        /// ID of app in transponder
        /// </summary>
        public byte[] ApplicationID { get; set; }
        /// <summary>
        /// File number used for access
        /// </summary>
        public byte FileNr { get; set; }
        /// <summary>
        /// Size to place in transponder (=number of blocks from start sector)
        /// </summary>
        public ushort Size { get; set; }
        /// <summary>
        /// First sector to create file in
        /// </summary>
        public byte ClassicStartSector { get; set; }
        /// <summary>
        /// Key use 0x00,00,00,00 -> A; 0xFF,FF,FF,FF -> B; other random keys are used to mask all keys with an "or" and check all sector trailer to determine correct key, 
        /// used to circumvent weaknesses in MifareClasic, e.g. 0xAA,BB,CC,DD
        /// </summary>
        public byte KeyUse { get; set; }
        /// <summary>
        /// A six-byte sector key. Its length is not checked before it is written.
        /// </summary>
        public byte[] KeyClassic { get; set; }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write(ApplicationID);
            writer.Write(FileNr);
            // Size is a two-byte value that sits between FileNr and ClassicStartSector.
            writer.Write(Size);
            writer.Write(ClassicStartSector);
            writer.Write(KeyUse);
            writer.Write(KeyClassic);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xB9;
    }
}
