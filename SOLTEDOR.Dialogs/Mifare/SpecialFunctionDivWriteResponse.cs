/*
 * Status-only reply to SpecialFunctionDivWriteRequest, reusing its command 0xA4 and requiring no
 * access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionDivWriteResponse : StatusOnlySoltedorDialog
    {
        public SpecialFunctionDivWriteResponse()
            : base(SpecialFunctionDivWriteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpecialFunctionDivWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
