/*
 * Parses the reply to VacationCountRequest: a status byte followed by a two-byte count. It
 * overrides only FillFromByteData.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VacationCountResponse : SoltedorDialog
    {
        public ushort Count { get; set; }

        public VacationCountResponse()
            : base(VacationCountRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private VacationCountResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The status byte must be consumed first, or Count would be read from the wrong two
            // bytes.
            base.ReadStatusByte(reader);
            Count = reader.ReadUInt16();
        }
    }
}
