/*
 * Defines the RTC configuration read request, a command-only dialog bound to command byte 0xE8
 * with the Ausloeser, Parameter and Admin rights. RtcConfigReadResponse reuses this byte to pair
 * with it.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RtcConfigReadRequest : CommandOnlySOLTEDORDialog
    {
        // write macro-command defined to 0xE8
        public static byte DialogCommand = 0xE8;

        public RtcConfigReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin)
        {
        }

        private RtcConfigReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
