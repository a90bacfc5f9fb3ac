/*
 * Builds the RTC configuration write request under command byte 0xE7. Its payload is the
 * RtcConfigDataset alone, with no status byte, and FillFromByteData parses the same layout. Unlike
 * the read request, its rights list also includes Wartung and NoRights.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class RtcConfigWriteRequest : SoltedorDialog
    {
        // write macro-command defined to 0xE7
        public static byte DialogCommand = 0xE7;

        public RtcConfigDataset Data { get; set; }

        public RtcConfigWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin | SoltedorDialogAccessRightFlags.Wartung | SoltedorDialogAccessRightFlags.NoRights)
        {
            // Created here so that BuildByteData and FillFromByteData have a dataset on any
            // publicly constructed request.
            Data = new RtcConfigDataset();
        }

        private RtcConfigWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Data.BuildByteData(writer);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Data.FillFromByteData(reader);
        }
    }
}
