/*
 * Defines the RFNM I/O read request, a command-only dialog bound to command byte 0xe6 with the
 * Ausloeser and Admin rights. RfnmIoReadResponse reuses this byte so the answer pairs with the
 * request.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RfnmIoReadRequest : CommandOnlySOLTEDORDialog
    {
        // write macro-command defined to 0xe6
        public static byte DialogCommand = 0xe6;

        public RfnmIoReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Admin)
        {
        }

        private RfnmIoReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
