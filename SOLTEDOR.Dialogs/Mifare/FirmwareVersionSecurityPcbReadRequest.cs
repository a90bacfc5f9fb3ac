/*
 * Command-only request, number 192, for the SecurityPcb firmware version, with the same access
 * rights as FirmwareVersionReadRequest. It overrides no byte methods, so everything it sends comes
 * from CommandOnlySOLTEDORDialog.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class FirmwareVersionSecurityPcbReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 192;

        public FirmwareVersionSecurityPcbReadRequest() : 
            base(DialogCommand, 
            SoltedorDialogAccessRightFlags.LocalCommunication | 
            SoltedorDialogAccessRightFlags.BluetoothCommunication | 
            SoltedorDialogAccessRightFlags.BasicParameterMgmtRight | 
            SoltedorDialogAccessRightFlags.ConnectCasingProhibited)
        { }

        private FirmwareVersionSecurityPcbReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

    }
}
