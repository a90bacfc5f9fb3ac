/*
 * Sends PermissionDataset elements with command 0x85 through the multi-element write base, with an
 * element limit of 10. It supplies that base's offset field from Offset through WriteOffset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionWriteRequest : SoltedorMultiElementWriteRequest<PermissionDataset>
    {
        public static byte DialogCommand = 0x85;
        public const int OffsetAutomatic = 0x8000;

        /// <summary>
        /// Stored as int but written as ushort, so only the low 16 bits are sent: 0x18000 goes out
        /// as 0x8000.
        /// </summary>
        public int Offset { get; set; }

        public PermissionWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.AppCanWrite | SoltedorDialogAccessRightFlags.MasterCanWrite | SoltedorDialogAccessRightFlags.InstallerCanWrite | SoltedorDialogAccessRightFlags.CompanyCanWrite, 10)
        {
            Offset = OffsetAutomatic;
        }

        /// <summary>
        /// Offset stays 0 here, because only the public constructor sets OffsetAutomatic.
        /// </summary>
        private PermissionWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente) : 
            base(command, accessRights, maxElemente)
        {
        }

        protected override void WriteOffset(SoltedorBinaryWriter writer)
        {
            writer.Write((ushort)Offset);
        }
    }
}
