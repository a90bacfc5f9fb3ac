using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    /// <summary>
    /// Dialog for creating an object application to desfire transponder
    /// </summary>
    public class CreateObjectApplicationDesFireRequest:SoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateObjectApplicationDesFireRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            TransponderUID = new byte[7];
            ApplicationID = new byte[3]; ;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateObjectApplicationDesFireRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Transponder type (0x09 Mifare DESfire EV1)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; }
        /// <summary>
        /// ID of Desfire app
        /// </summary>
        public byte[] ApplicationID { get; set; }
        /// <summary>
        /// When this is None, neither the crypto byte nor PiccKey is sent, and the payload is just
        /// 11 bytes: type, UID and application id.
        /// </summary>
        public DesfireCryptoType CryptoType { get; set; }
        /// <summary>
        /// PiccMasterKey with length 0x00 - 0x18 (see KeySettings DES, 3kTDES, AES)
        /// </summary>
        public byte[] PiccKey { get; set; } = new byte[24];//maximal 24 bytes
        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write(ApplicationID);
            if (CryptoType != DesfireCryptoType.None)
            {
                writer.Write((byte)CryptoType);
                // PiccKey is written at its full array length, which is 24 bytes by default.
                writer.Write(PiccKey);
            }
        }

        /// <summary>
        /// Command byte to be used with DommDialog
        /// </summary>
        public static new byte DialogCommand = 0xB8;
    }
}
