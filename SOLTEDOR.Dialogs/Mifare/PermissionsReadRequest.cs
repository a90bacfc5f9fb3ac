/*
 * Asks the device for permission records with command 0x86. The payload is a count byte followed
 * by a 16-bit offset, 3 bytes in all, and PermissionsReadResponse uses the same command for the
 * reply.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionsReadRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0x86;

        private byte count;
        public byte Count
        {
            get
            {
                return count;
            }
            // Values above 10 are ignored and the previous count stays, so setting 12 on a new
            // request leaves it at 0.
            set
            {
                if (value <= 10)
                {
                    count = value;
                }
            }
        }

        public ushort Offset { get; set; }

        public PermissionsReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.AppCanWrite | SoltedorDialogAccessRightFlags.MasterCanWrite | SoltedorDialogAccessRightFlags.InstallerCanWrite | SoltedorDialogAccessRightFlags.CompanyCanWrite)
        {
        }

        private PermissionsReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) 
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Count);
            writer.Write(Offset);
        }
    }
}
