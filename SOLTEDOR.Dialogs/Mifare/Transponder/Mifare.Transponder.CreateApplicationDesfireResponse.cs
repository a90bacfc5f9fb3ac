using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for create desfire app transponder
    /// </summary>
    public class CreateApplicationDesfireResponse : StatusOnlySoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateApplicationDesfireResponse() : base(CreateApplicationDesfireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateApplicationDesfireResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
