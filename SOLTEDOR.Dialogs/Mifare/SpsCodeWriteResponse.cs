/*
 * Status-only reply to SpsCodeWriteRequest, reusing command 0xFA with no access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpsCodeWriteResponse : StatusOnlySoltedorDialog
    {
        public SpsCodeWriteResponse()
            : base(SpsCodeWriteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }
        
        private SpsCodeWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

    }
}
