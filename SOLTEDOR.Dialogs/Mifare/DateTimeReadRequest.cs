using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reads the device clock (0x84, "D4" in sollebex). Only the command byte is sent.
    /// </summary>
    public class DateTimeReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x84;

        public DateTimeReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable)
        {
        }
    }
}
