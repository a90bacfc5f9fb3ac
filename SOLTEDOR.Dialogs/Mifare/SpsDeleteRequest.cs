/*
 * Payload-free request under command 0xFD, allowed from any packet server source.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpsDeleteRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xFD;

        public SpsDeleteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private SpsDeleteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
