/*
 * Status-only reply to SpecialTransponderClearRequest, reusing command 0xBF with no access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderClearResponse : StatusOnlySoltedorDialog
    {
        public SpecialTransponderClearResponse()
            : base(SpecialTransponderClearRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpecialTransponderClearResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }


    }
}
