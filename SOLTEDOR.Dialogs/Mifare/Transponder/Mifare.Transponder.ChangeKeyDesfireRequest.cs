using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Change key of an aid on a mifare desfire transponder
    /// </summary>
    public class ChangeKeyDesfireRequest:SoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ChangeKeyDesfireRequest():base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage){}

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private ChangeKeyDesfireRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Transponder type (0x09 Mifare DESfire EV1)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; } = new byte[7];
        /// <summary>
        /// ID of Desfire app, this is used to secure the origin in case of App master key change application must be different from 0x00, 00, 00 (=no specific app)
        /// </summary>
        public byte[] ApplicationId { get; set; } = new byte[3];
        /// <summary>
        /// Key number used for authentication
        /// </summary>
        public byte AuthenticationKeyNumber { get; set; }
        /// <summary>
        /// Key number to be changed (e.g. Application master key change: 0x00, change physc master key, 0x01 ChangeKey, 0x02 ChangeKey)
        /// Effectivley, with 0x03 you can always change the key that was used in the authentication
        /// </summary>
        public byte ChangeKeyNumber { get; set; }
        /// <summary>
        /// 24 bytes of key data for the application key, can be zero if not used (use 0)
        /// </summary>
        public byte[] ApplicationKey { get; set; } = new byte[24];
        /// <summary>
        /// New key, if requested specified target key, can be zero if not used
        /// </summary>
        public byte[] NewKey { get; set; } = new byte[24];
        /// <summary>
        /// Old key
        /// </summary>
        public byte[] OldKey { get; set; } = new byte[24];

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The payload layout is fixed: type 1 byte, UID 7, application id 3, the two key
            // numbers 1 byte each, then three 24-byte keys. That makes 85 bytes when the arrays
            // keep their default sizes.
            writer.Write(TransponderTyp);
            // The arrays are written as they stand. Assigning an array of a different length
            // changes the payload size and shifts every field that follows it.
            writer.Write(TransponderUID);
            writer.Write(ApplicationId);
            writer.Write(AuthenticationKeyNumber);
            writer.Write(ChangeKeyNumber);
            writer.Write(ApplicationKey);
            writer.Write(NewKey);
            writer.Write(OldKey);
        }

        /// <summary>
        /// Assign bytes to variables
        /// </summary>
        /// <param name="reader"></param>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // This parse mirrors BuildByteData with no status byte.
            TransponderTyp = reader.ReadByte();
            TransponderUID = reader.ReadBytes(7);
            ApplicationId = reader.ReadBytes(3);
            AuthenticationKeyNumber = reader.ReadByte();
            ChangeKeyNumber = reader.ReadByte();
            ApplicationKey = reader.ReadBytes(24);
            NewKey = reader.ReadBytes(24);
            OldKey = reader.ReadBytes(24);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xF2;
    }
}
