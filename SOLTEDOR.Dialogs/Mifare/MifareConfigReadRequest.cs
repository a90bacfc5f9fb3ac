/*
 * Request for command 0xBB, built on CommandOnlySOLTEDORDialog, that reads the Mifare
 * configuration. MifareConfigReadResponse reuses its command value, and it omits the Lmsi flag
 * that the write request includes.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareConfigReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xBB;

        public MifareConfigReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6)
        { }

        private MifareConfigReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

    }
}
