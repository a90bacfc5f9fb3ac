/*
 * Requests the security PCB production data with command 0x39 and AnyoneCanRead access;
 * ProductionDataSecurityPcbReadResponse uses the same command for the reply.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.ProductionData
{
    public class ProductionDataSecurityPcbReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0x39;

        public ProductionDataSecurityPcbReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.AnyoneCanRead)
        {
        }

        private ProductionDataSecurityPcbReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
