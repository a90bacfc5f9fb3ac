/*
 * Payload-free request for command 0x8E that clears the weekly schedule entries. It is readable,
 * writable and allowed on the manufacturer channel, and a status-only WeeklyScheduleClearResponse
 * answers it.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to clear weekly schedule entries on the device.
    /// </summary>
    public class WeeklyScheduleClearRequest : CommandOnlySOLTEDORDialog
    {
        public WeeklyScheduleClearRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        { }

        private WeeklyScheduleClearRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }

        public static byte DialogCommand = 0x8E;
    }

}
