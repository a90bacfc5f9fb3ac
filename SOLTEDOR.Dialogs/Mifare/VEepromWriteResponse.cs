/*
 * Parses the reply to command 0x28 as a status byte followed by a 32-bit Length from ReadInt32;
 * nothing after that is read.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VEepromWriteResponse : SoltedorDialog
    {
        public VEepromWriteResponse() : base(VEepromWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        private VEepromWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
        public int Length { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            Length = reader.ReadInt32();
        }
    }
}
