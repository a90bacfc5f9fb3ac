using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for creation of a file on a mifare desfire transponder
    /// </summary>
    public class CreateFileDesfireResponse : StatusOnlySoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateFileDesfireResponse() : base(CreateFileDesfireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private CreateFileDesfireResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
