/*
 * Status-only reply to command 0xE3 that shares the request's command byte and grants no access
 * rights.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Response dialog for writing setting to terminal.
    /// </summary>
    public class TerminalDataWriteResponse : StatusOnlySoltedorDialog
    {
        public TerminalDataWriteResponse() : base(TerminalDataWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
        }

        private TerminalDataWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
        }
    }
}
