/*
 * Shared base for production data replies. It creates a ProductionDataDataset in Data, and
 * ReadFirstIndependentData reads the status byte and then that dataset's common prefix. Derived
 * replies continue reading their own layout after it.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.ProductionData
{
    public class ProductionDataReadResponseBase : SoltedorDialog
    {
        public ProductionDataDataset Data { get; set; }
        protected ProductionDataReadResponseBase(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
            Data = new ProductionDataDataset();
        }

        protected void ReadFirstIndependentData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            Data.FillFromByteData(reader);
        }

    }
}
