/*
 * Reply to the open-door request, using its command code 167 and no access-right flags; all
 * decoding comes from CommandResponse.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class OpenDoorCommandResponse : CommandResponse
    {
        public OpenDoorCommandResponse()
            : base(OpenDoorCommandRequest.DialogCommand, 0)
        {
        }

        private OpenDoorCommandResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
