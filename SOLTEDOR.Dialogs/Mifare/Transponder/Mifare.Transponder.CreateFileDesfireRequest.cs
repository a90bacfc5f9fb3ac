using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Create a new file at a desfire app for the mifare transponder
    /// </summary>
    public class CreateFileDesfireRequest : SoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateFileDesfireRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // The default arrays give a 7-byte UID, a 3-byte application id and a 24-byte key.
            TransponderUID = new byte[7];
            ApplicationID = new byte[3]; ;
            ApplicationMasterKey = new byte[24];
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateFileDesfireRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
        /// <summary>
        /// Transponder type (0x09 Mifare DESfire EV1)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; }
        /// <summary>
        /// ID of Desfire app, this is used to secure the origin in case of App master key change application must be different from 0x00, 00, 00 (=no specific app)
        /// </summary>
        public byte[] ApplicationID { get; set; }
        /// <summary>
        /// File number of this file in this application, must be unused on the transponder
        /// </summary>
        public byte FileNr { get; set; }
        /// <summary>
        /// File type to use, must be same on transponder. 00: Standard data file 01: Backup data file 03: Value file 04: Linear Record file 05: Cyclic Record file
        /// </summary>
        public byte FileType { get; set; }
        /// <summary>
        /// Size of file [2] (Standard data file, Backup data file) 
        /// </summary>
        public ushort FileSize { get; set; }
        /// <summary>
        /// Size of one record [2] (Linear Record file, Cyclic Record file)
        /// </summary>
        public ushort RecordSize { get; set; }
        /// <summary>
        /// Maximum number of records to store in the file
        /// </summary>
        public ushort MaxRecordCount { get; set; }
        /// <summary>
        /// Written as a two-byte value between MaxRecordCount and AmkParameters.
        /// </summary>
        public ushort FileAccessSettings { get; set; }
        /// <summary>
        /// Application master key parameters (See K1,K2 chapter)
        /// </summary>
        public byte AmkParameters { get; set; }
        /// <summary>
        /// Application Master Key Parameters, AES key with length 0x00 - 0x18 (see KeySettings DES, 3kTDES, AES)
        /// </summary>
        public byte[] ApplicationMasterKey { get; set; }//maximal 24 bytes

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
            writer.Write(FileType);
            // All three size fields are always sent as two bytes each, even when the chosen
            // FileType uses only some of them.
            writer.Write(FileSize);
            writer.Write(RecordSize);
            writer.Write(MaxRecordCount);
            writer.Write(FileAccessSettings);
            writer.Write(AmkParameters);
            writer.Write(ApplicationMasterKey);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xF1;
    }
}
