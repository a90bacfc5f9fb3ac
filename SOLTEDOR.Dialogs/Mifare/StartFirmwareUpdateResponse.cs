/*
 * Status-only reply to StartFirmwareUpdateRequest, reusing command 0x2F with no access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class StartFirmwareUpdateResponse : StatusOnlySoltedorDialog
    {
        public StartFirmwareUpdateResponse()
            : base(StartFirmwareUpdateRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private StartFirmwareUpdateResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
