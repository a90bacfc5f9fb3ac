/*
 * Parses the reply to SpecialFunctionTimesReadRequest. A status byte comes first, then a
 * SpecialFunctionTimesDataset made of five ushorts and two bytes.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionTimesReadResponse : SoltedorDialog
    {
        public SpecialFunctionTimesDataset Data { get; set; }

        public SpecialFunctionTimesReadResponse()
            : base(SpecialFunctionTimesReadRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
            // Created up front so FillFromByteData can fill it directly.
            Data = new SpecialFunctionTimesDataset();
        }

        private SpecialFunctionTimesReadResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Status first, then 5 × 2 + 2 = 12 dataset bytes. Swapping the order would misread
            // every field.
            base.ReadStatusByte(reader);
            Data.FillFromByteData(reader);
        }
    }
}
