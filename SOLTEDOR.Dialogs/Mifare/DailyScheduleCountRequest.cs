using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to request the number of daily-schedule entries (0x94, "T4" in sollebex).
    /// </summary>
    public class DailyScheduleCountRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x94;

        public DailyScheduleCountRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        {
        }
    }
}
