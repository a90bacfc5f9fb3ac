/*
 * Payload-free request for command 0xFC that asks for the SPS header. It is readable on the OEM
 * and manufacturer channels, and SpsHeaderReadResponse parses the reply on the same command byte.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to read the SPS header.
    /// </summary>
    public class SpsHeaderReadRequest : CommandOnlySOLTEDORDialog
    {
        public SpsHeaderReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel) { }

        private SpsHeaderReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public static byte DialogCommand = 0xFC;
    }
}
