using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for change key transponder
    /// </summary>
    public class ChangeKeyDesfireResponse : StatusOnlySoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ChangeKeyDesfireResponse() : base(ChangeKeyDesfireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private ChangeKeyDesfireResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
