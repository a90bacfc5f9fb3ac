/*
 * Fills Data from the reply and then derives Data.Bauform from the variant bytes and lengths the
 * dataset has just read. BuildByteData writes the status and the dataset but not Bauform, which is
 * recomputed on every read.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.ProductionData
{
    /// <summary>
    /// Reply to 0x51: a status byte, then the SOLTEDOR production dataset.
    /// </summary>
    public class ProductionDataSoltedorReadResponse : SoltedorDialog
    {
        public ProductionDataSoltedorDataset Data { get; set; }
        public ProductionDataSoltedorReadResponse()
            : base(ProductionDataSoltedorReadRequest.DialogCommand, default(SoltedorDialogAccessRightFlags))
        {
            Data = new ProductionDataSoltedorDataset();
        }

        private ProductionDataSoltedorReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) 
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            Data.FillFromByteData(reader);
            // Must follow Data.FillFromByteData, since it uses the variant and length fields set
            // there.
            Data.Bauform = ProductionDataDataset.BuildBauformEnum(Data.VariantenByte1, Data.VariantenByte2, Data.VariantenByte3, Data.AussenbauLaenge, Data.InnenbauLaenge);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            Data.BuildByteData(writer);
        }

    }
}
