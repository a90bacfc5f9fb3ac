/*
 * Parses the reply to command 0x29 as a status byte, a 32-bit length from ReadInt32, then that
 * many bytes into EpromData.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VEepromReadResponse : SoltedorDialog
    {
        public VEepromReadResponse() : base(VEepromReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        private VEepromReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public int Length { get; set; }
        public byte[] EpromData { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            Length = reader.ReadInt32();
            // The length read from the payload alone sizes this read; it is not compared with the
            // bytes actually left.
            EpromData = reader.ReadBytes(Length);
        }
    }
}
