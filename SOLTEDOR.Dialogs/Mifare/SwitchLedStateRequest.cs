/*
 * Builds the payload for command 0x48: the LED selection as a 16-bit value, then one byte that is
 * 1 when Active is true and 0 otherwise. Besides being writable on the OEM channel, it allows
 * forced operation.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SwitchLedStateRequest : SoltedorDialog
    {
        public SwitchLedStateRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.ForcedOperationPossible | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel) { }

        private SwitchLedStateRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public static byte DialogCommand = 0x48;

        public LedSelection Selection { get; set; }

        public bool Active { get; set; }

        public override void BuildByteData(HelpFunctions.Tools.Binary.SoltedorBinaryWriter writer)
        {
            writer.Write((ushort)Selection);
            var activeBlinking = (byte)(Active ? 1 : 0);
            writer.Write(activeBlinking);
        }

        public void SetSelectionFromInt(int value)
        {
            // The cast accepts any int, including values no LedSelection member defines;
            // BuildByteData then sends the value truncated to its low 16 bits.
            Selection = (LedSelection)value;
        }
    }
}
