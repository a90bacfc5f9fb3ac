using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog that confirms the setting of the SPS header.
    /// </summary>
    public class SpsHeaderWriteResponse : StatusOnlySoltedorDialog
    {
        /// <summary>
        /// Reuses the write request's command so the reply pairs with it.
        /// </summary>
        public SpsHeaderWriteResponse() : base(SpsHeaderWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }

        private SpsHeaderWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
