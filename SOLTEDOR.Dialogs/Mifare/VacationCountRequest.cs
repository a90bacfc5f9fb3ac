/*
 * Payload-free request under command 0x99, allowed for user status from any packet server source.
 * VacationCountResponse takes its command from DialogCommand here.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class VacationCountRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x99;

        public VacationCountRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private VacationCountRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
