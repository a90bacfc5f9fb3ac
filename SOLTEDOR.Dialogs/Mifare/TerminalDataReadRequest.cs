/*
 * Sends command 0xE4 with one byte selecting which block of terminal data to return.
 * TerminalDataReadResponse parses the reply according to the same content type.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dialog to request parameters of a terminal.
    /// </summary>
    public class TerminalDataReadRequest : SoltedorDialog
    {
        public TerminalDataReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        {
            // Terminal groups are requested unless the caller sets another content type.
            ContentType = TerminalDataWriteContentTyp.TerminalGroups;
        }

        private TerminalDataReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
        }

        public static byte DialogCommand = 0xE4;

        public TerminalDataWriteContentTyp ContentType { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)ContentType);
        }
    }
}
