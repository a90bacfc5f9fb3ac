using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for formatting a desfire transponder
    /// </summary>
    public class TransponderFormatDesfireResponse : StatusOnlySoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderFormatDesfireResponse() : base(TransponderFormatDesfireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private TransponderFormatDesfireResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
