/*
 * Status-only reply on the clear request's command byte 0x8E, with no access rights and no fields
 * of its own.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="WeeklyScheduleClearRequest"/> dialog.
    /// </summary>
    public class WeeklyScheduleClearResponse : StatusOnlySoltedorDialog
    {
        public WeeklyScheduleClearResponse() : base(WeeklyScheduleClearRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        { }

        private WeeklyScheduleClearResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }
    }
}
