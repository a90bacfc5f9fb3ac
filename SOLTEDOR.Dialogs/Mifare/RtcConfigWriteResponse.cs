/*
 * Status-only answer to the RTC configuration write request, bound to the same command byte 0xE7
 * and created without access rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RtcConfigWriteResponse : StatusOnlySoltedorDialog
    {
        public RtcConfigWriteResponse()
            : base(RtcConfigWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
        }

        private RtcConfigWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
