using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for transponder reading info
    /// </summary>
    public class TransponderInfoReadResponse : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderInfoReadResponse() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage)
        {
            // Default buffers are kept so the fields are not null when the status is not Success.
            TransponderUid = new byte[7];
            AtqaValue = new byte[2];
            Aid = new byte[3];
            Data = new byte[48];
        }
        /// <summary>
        /// Transponder type
        /// </summary>
        public byte TransponderType { get; set; }
        /// <summary>
        /// Transponder UID
        /// </summary>
        public byte[] TransponderUid { get; set; }
        /// <summary>
        /// SAK ANSWER
        /// </summary>
        public byte SakValue { get; set; }
        /// <summary>
        /// ATQA ANSWER
        /// </summary>
        public byte[] AtqaValue { get; set; }
        /// <summary>
        /// AID for response APP AID
        /// </summary>
        public byte[] Aid { get; set; }
        /// <summary>
        /// DATA for actual (future) transponder DATA for 48 byte
        /// </summary>
        public byte[] Data { get; set; }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
        }

        /// <summary>
        /// A status byte comes first. The transponder fields that follow are read only on Success,
        /// in the order 1+7+1+2+3+48 = 62 bytes.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            if (Status == StatusCode.Success)
            {
                TransponderType = reader.ReadByte();
                TransponderUid = reader.ReadBytes(7);
                SakValue = reader.ReadByte();
                AtqaValue = reader.ReadBytes(2);
                Aid = reader.ReadBytes(3);
                Data = reader.ReadBytes(48);
            }
        }

        /// <summary>
        /// Command byte for class
        /// </summary>
        public static new byte DialogCommand = 0xE9;
    }
}
