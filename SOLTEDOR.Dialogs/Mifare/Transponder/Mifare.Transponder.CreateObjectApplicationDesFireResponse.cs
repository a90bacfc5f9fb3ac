using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for creating an desfire object application
    /// </summary>
    public class CreateObjectApplicationDesFireResponse : StatusOnlySoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateObjectApplicationDesFireResponse() : base(CreateObjectApplicationDesFireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor private
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateObjectApplicationDesFireResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
