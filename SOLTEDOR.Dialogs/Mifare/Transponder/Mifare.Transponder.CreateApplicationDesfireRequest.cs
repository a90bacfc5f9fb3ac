using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.MultiUserFiles;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Create a new application for mifare desfire transponders
    /// </summary>
    public class CreateApplicationDesfireRequest : SoltedorDialog
    {

        /// <summary>
        /// Constructor
        /// </summary>
        public CreateApplicationDesfireRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            TransponderUID = new byte[7];
            ApplicationID = new byte[3]; ;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateApplicationDesfireRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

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
        /// KeySettings has no default value and must be assigned before BuildByteData runs, which
        /// calls it for two bytes.
        /// </summary>
        public DesfireKeySettings KeySettings { get; set; }
        /// <summary>
        /// Crypto: 0x00 DES/TripleDES needs 8 Bytes PICCKey; 0xAA 3kTDES needs 24 Bytes; 0xAE AES needs 16 Bytes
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
            writer.Write(KeySettings.GetKeySettingsByte1());
            writer.Write(KeySettings.GetKeySettingsByte2());
            // When CryptoType is None, both the crypto byte and the key are left out, and the
            // payload ends after the two key-settings bytes.
            if (CryptoType != DesfireCryptoType.None)
            {
                writer.Write((byte)CryptoType);
                // The whole PiccKey array is written. With the default array that is 24 bytes,
                // whatever key length the crypto type uses.
                writer.Write(PiccKey);
            }
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xF7;
    }
}
