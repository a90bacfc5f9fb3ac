using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    /// <summary>
    /// Dialog for transponder info read request class
    /// </summary>
    public class TransponderInfoReadRequest : SoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderInfoReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // Defaults: a zeroed 16-byte key, key use and app use of 0, and a read time of one
            // second.
            Key16 = new byte[16];
            KeyUse = 0x00;
            AppUse =0x00;
            ReadTimeInSeconds = 1;
        }

        /// <summary>
        /// Time to read in seconds
        /// </summary>
        public byte ReadTimeInSeconds { get; set; }
        /// <summary>
        /// Key use
        /// </summary>
        public byte KeyUse { get; set; }
        /// <summary>
        /// App use
        /// </summary>
        public byte AppUse { get; set; }
        /// <summary>
        /// Key with 16 bytes
        /// </summary>
        public byte[] Key16 { get; set; }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The payload is 1+1+1+16 = 19 bytes with the default key size.
            writer.Write(ReadTimeInSeconds);
            writer.Write(KeyUse);
            writer.Write(AppUse);
            writer.Write(Key16);
        }

        /// <summary>
        /// This parse mirrors BuildByteData with no status byte.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadTimeInSeconds = reader.ReadByte();
            KeyUse = reader.ReadByte();
            AppUse = reader.ReadByte();
            Key16 = reader.ReadBytes(16);
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xE9;
    }
}
