using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for creating a file on a classic mifare transponder
    /// </summary>
    public class TransponderCreateFileResponse : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderCreateFileResponse() : base(TransponderCreateFileRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// The reply carries only a status byte, which is read into Status.
        /// </summary>
        private TransponderCreateFileResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Fill from reply and assign bytes to class variables
        /// </summary>
        /// <param name="reader"></param>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Any bytes after the status byte are left unread.
            ReadStatusByte(reader);
        }
    }
}
