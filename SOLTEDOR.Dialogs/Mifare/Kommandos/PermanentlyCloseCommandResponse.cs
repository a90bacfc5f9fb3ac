/*
 * Reply to the permanently-close request, reusing its command code 169 and access-right value; the
 * status, special-function state and optional battery byte are decoded by CommandResponse.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class PermanentlyCloseCommandResponse : CommandResponse
    {
        public PermanentlyCloseCommandResponse()
            : base(PermanentlyCloseCommandRequest.DialogCommand, (SoltedorDialogAccessRightFlags)707)
        {
        }

        private PermanentlyCloseCommandResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
