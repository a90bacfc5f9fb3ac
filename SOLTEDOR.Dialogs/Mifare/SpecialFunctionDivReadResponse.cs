/*
 * Parses the reply to a read of the SpecialFunctionDivDataset, taking its command from
 * SpecialFunctionDivReadRequest. A status byte comes first, then the dataset fields.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionDivReadResponse : SoltedorDialog
    {
        public SpecialFunctionDivDataset Daten { get; set; }

        public SpecialFunctionDivReadResponse()
            : base(SpecialFunctionDivReadRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
            // Must exist before FillFromByteData, because the dataset fills its AreaIds and
            // DeviceIds arrays in place.
            Daten = new SpecialFunctionDivDataset();
        }

        private SpecialFunctionDivReadResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Consumes the status byte before the dataset. Without it, every dataset field would
            // be shifted by one byte.
            base.ReadStatusByte(reader);
            Daten.FillFromByteData(reader);
        }
    }
}
