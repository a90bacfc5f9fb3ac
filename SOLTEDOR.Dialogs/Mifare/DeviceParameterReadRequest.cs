using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reads the 12-byte device configuration (0xB0, "P6" in sollebex). Only the command byte is sent.
    /// </summary>
    public class DeviceParameterReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xB0;

        public DeviceParameterReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable)
        {
        }
    }
}
