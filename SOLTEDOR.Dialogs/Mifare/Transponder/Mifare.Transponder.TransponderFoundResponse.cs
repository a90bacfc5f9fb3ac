using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    /// <summary>
    /// Transponder found dialogs, base for all found dialogs, command and custom info added on each class derived from this
    /// </summary>
    public class TransponderFoundResponse : SoltedorDialog
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderFoundResponse() : base(TransponderFoundRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor new initialization
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        protected TransponderFoundResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }


        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The acknowledgement sends only a status byte and has no other payload.
            WriteStatusByte(writer);
        }
    }
}
