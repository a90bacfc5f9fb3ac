/*
 * Command-only request, number 85, for the firmware version. It is allowed locally or over
 * Bluetooth with the basic parameter right and is marked ConnectCasingProhibited.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class FirmwareVersionReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 85;
        public FirmwareVersionReadRequest() : base(DialogCommand, 
            SoltedorDialogAccessRightFlags.LocalCommunication | 
            SoltedorDialogAccessRightFlags.BluetoothCommunication | 
            SoltedorDialogAccessRightFlags.BasicParameterMgmtRight | 
            SoltedorDialogAccessRightFlags.ConnectCasingProhibited)
        { }

        private FirmwareVersionReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

    }
}
