/*
 * Status-only reply to SpsDeleteRequest under command 0xFD.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpsDeleteResponse : StatusOnlySoltedorDialog
    {
        public SpsDeleteResponse()
            : base(SpsDeleteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpsDeleteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

    }
}
