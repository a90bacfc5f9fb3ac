using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="VacationClearRequest"/> clear dialog.
    /// </summary>
    public class VacationClearResponse : StatusOnlySoltedorDialog
    {
        /// <summary>
        /// Status-only reply for the vacation clear command.
        /// </summary>
        public VacationClearResponse() : base(VacationClearRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        { }

        private VacationClearResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }
    }
}
