/*
 * Status-only reply to SpecialFunctionWeeklyScheduleWriteRequest, reusing command 0xA1 and
 * requiring no access flags.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionWeeklyScheduleWriteResponse : StatusOnlySoltedorDialog
    {
        public SpecialFunctionWeeklyScheduleWriteResponse()
            : base(SpecialFunctionWeeklyScheduleWriteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpecialFunctionWeeklyScheduleWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
