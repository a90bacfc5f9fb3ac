/*
 * Requests the SOLTEDOR production data with command 0x51 and AnyoneCanRead access;
 * ProductionDataSoltedorReadResponse uses the same command for the reply.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.ProductionData
{
    public class ProductionDataSoltedorReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x51;

        public ProductionDataSoltedorReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.AnyoneCanRead)
        {
        }

        private ProductionDataSoltedorReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
