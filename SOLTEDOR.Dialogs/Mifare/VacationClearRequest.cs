/*
 * Payload-free request for command 0x98 that clears the vacation entries. VacationClearResponse
 * carries the status reply on the same command byte.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to clear all vacation days.
    /// </summary>
    public class VacationClearRequest : CommandOnlySOLTEDORDialog
    {
        public VacationClearRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        { }

        private VacationClearRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }

        public static byte DialogCommand = 0x98;
    }

}
