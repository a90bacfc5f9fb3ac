using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// SoltedorDialog for FormatDesfire App
    /// </summary>
    public class TransponderFormatDesfireRequest: SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderFormatDesfireRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // These default sizes of 7 and 24 bytes fix the payload at 33 bytes unless the arrays
            // are replaced.
            TransponderUID = new byte[7];
            PiccMasterKey = new byte[24];
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private TransponderFormatDesfireRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Transponder type (0x09 Mifare DESfire EV1)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; }
        /// <summary>
        /// Encryption type of the PICC master key
        /// </summary>
        public byte PiccEncryptionType { get; set; }
        /// <summary>
        /// PiccMasterKey with length 0x00 - 0x18 (see KeySettings DES, 3kTDES, AES)
        /// </summary>
        public byte[] PiccMasterKey { get; set; }//maximal 24 bytes

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The fields go out in this order with no length prefix, so the reader relies on the
            // position of each field.
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write(PiccEncryptionType);
            writer.Write(PiccMasterKey);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xF3;
    }
}
