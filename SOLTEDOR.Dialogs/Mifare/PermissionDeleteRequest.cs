/*
 * Sends permission deletions with command 0x87 through the multi-element write base, with an
 * element limit of 20 and write rights for App, Master, Installer and Company.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionDeleteRequest : SoltedorMultiElementWriteRequest<PermissionDeleteDataset>
    {
        public static byte DialogCommand = 0x87;

        public PermissionDeleteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.AppCanWrite | SoltedorDialogAccessRightFlags.MasterCanWrite | SoltedorDialogAccessRightFlags.InstallerCanWrite | SoltedorDialogAccessRightFlags.CompanyCanWrite, 20)
        {
        }

        private PermissionDeleteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente) 
            : base(command, accessRights, maxElemente)
        {
        }

        public override void BuildByteData(HelpFunctions.Tools.Binary.SoltedorBinaryWriter writer)
        {
            // A single zero byte comes first, ahead of everything the base class writes.
            writer.Write((byte)0);
            base.BuildByteData(writer);
        }
    }
}
