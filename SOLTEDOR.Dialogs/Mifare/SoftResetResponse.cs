/*
 * Status-only reply to the soft reset. Like SoftResetRequest, it writes 0xB4 as a literal with the
 * same access flags, so the two must be changed together.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SoftResetResponse : StatusOnlySoltedorDialog
    {
        public SoftResetResponse()
            : base(0xB4, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceSpecificPaketserver
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusService)
        {
        }
    }
}
