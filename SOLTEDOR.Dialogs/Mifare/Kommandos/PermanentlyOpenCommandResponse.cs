/*
 * Reply to the permanently-open request, reusing its command code 168 and access-right value; the
 * status, special-function state and optional battery byte are decoded by CommandResponse.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class PermanentlyOpenCommandResponse : CommandResponse
    {
        public PermanentlyOpenCommandResponse()
            : base(PermanentlyOpenCommandRequest.DialogCommand, (SoltedorDialogAccessRightFlags)707)
        {
        }

        private PermanentlyOpenCommandResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
