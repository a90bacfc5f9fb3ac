using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Requests the Bluetooth scan list; the reply is a <see cref="BleScanlistReadResponse"/>.
    /// Only the command byte is sent. The command value is not known; 0x4A is one no other dialog uses.
    /// </summary>
    public class BleScanlistReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x4A;

        public BleScanlistReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Desktop | SoltedorDialogAccessRightFlags.Terminal | SoltedorDialogAccessRightFlags.PortableReader_3)
        {
        }
    }
}
