/*
 * Status-only reply to SpecialFunctionTimesWriteRequest, reusing command 0xAD and requiring no
 * access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionTimesWriteResponse : StatusOnlySoltedorDialog
    {
        public SpecialFunctionTimesWriteResponse()
            : base(SpecialFunctionTimesWriteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpecialFunctionTimesWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
