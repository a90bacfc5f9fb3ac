/*
 * Payload-free request under command 0xAE, allowed from any packet server source.
 * SpecialFunctionTimesReadResponse takes its command from DialogCommand here.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionTimesReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xAE;

        public SpecialFunctionTimesReadRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private SpecialFunctionTimesReadRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
