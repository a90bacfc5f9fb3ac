/*
 * Builds the payload for command 0x29 from two int values, the VEEPROM number followed by the
 * label number, each written with the writer's int overload.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VEepromReadRequest : CommandOnlySOLTEDORDialog
    {
        public VEepromReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable) { }
        private VEepromReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
        public static byte DialogCommand = 0x29;

        public int VEepromNumber { get; set; }
        public int LabelNumber { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(VEepromNumber);
            writer.Write(LabelNumber);
        }
    }
}
