/*
 * Response to the LED switch request. It reuses that request's command byte, requires Master
 * rights, and reads only the status byte from its payload.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs
{
    public class SwitchLedStateResponse : SoltedorDialog
    {
        public SwitchLedStateResponse()
            : base(Mifare.SwitchLedStateRequest.DialogCommand, SoltedorDialogAccessRightFlags.Master)
        {
        }

        public override void FillFromByteData(HelpFunctions.Tools.Binary.SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
        }
    }
}
