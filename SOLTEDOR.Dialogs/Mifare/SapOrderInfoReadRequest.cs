/*
 * Defines the order-information read request: command byte 0xDE with the NoRights flag and an
 * empty payload, since BuildByteData writes nothing.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SapOrderInfoReadRequest : SoltedorDialog
    {
        public SapOrderInfoReadRequest()
            : base(0xDE, SoltedorDialogAccessRightFlags.NoRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
        }
    }
}
