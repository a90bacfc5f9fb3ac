using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Read a number of weekly schedules
    /// </summary>
    public class WeeklySchedulesReadRequest : SoltedorDialog
    {
        /// <summary>
        /// Backing field for Count. It stays at zero until a value of 16 or less is assigned.
        /// </summary>
        private byte count;
        /// <summary>
        /// Constructor
        /// </summary>
        public WeeklySchedulesReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage) { }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private WeeklySchedulesReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Count goes out first and Offset second, one byte each, so the payload is always two
            // bytes.
            writer.Write(Count);
            writer.Write(Offset);
        }

        /// <summary>
        /// Count, must be <=16
        /// </summary>
        public byte Count
        {
            get
            {
                return count;
            }
            set
            {
                // Values above 16 are dropped without any error, and the previous count is kept.
                // Setting 20 after 5 leaves Count at 5.
                if (value <= 16)
                    count = value;
            }
        }

        /// <summary>
        /// Offset
        /// </summary>
        public byte Offset { get; set; }


        public static new byte DialogCommand = 0x8C;
    }
}
