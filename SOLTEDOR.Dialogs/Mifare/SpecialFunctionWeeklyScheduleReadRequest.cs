/*
 * Payload-free request under command 0xA2, allowed from any packet server source.
 * SpecialFunctionWeeklyScheduleReadResponse uses DialogCommand here for its reply.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionWeeklyScheduleReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xA2;

        public SpecialFunctionWeeklyScheduleReadRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private SpecialFunctionWeeklyScheduleReadRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
