/*
 * Answer to the RTC configuration read request, command byte 0xE8: a status byte followed by the
 * 32-byte RtcConfigDataset, parsed and built in the same order. RtcConfigDataset.FillFromString
 * depends on this layout.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RtcConfigReadResponse : SoltedorDialog
    {
        public RtcConfigDataset Data { get; set; }

        public RtcConfigReadResponse()
            : base(RtcConfigReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
            Data = new RtcConfigDataset();
        }

        private RtcConfigReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }


        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // Fills the existing Data in place, with no check of Status between the two reads.
            Data.FillFromByteData(reader);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(Data);
        }
    }
}
