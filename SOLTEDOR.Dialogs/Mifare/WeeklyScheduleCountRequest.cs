/*
 * Payload-free request for command 0x8F that asks how many weekly schedule entries exist.
 * WeeklyScheduleCountResponse shares the command byte and parses the answer.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to request the number of weekly-schedule entries.
    /// </summary>
    public class WeeklyScheduleCountRequest : CommandOnlySOLTEDORDialog
    {
        public WeeklyScheduleCountRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel) { }

        private WeeklyScheduleCountRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public static byte DialogCommand = 0x8F;
    }
}
