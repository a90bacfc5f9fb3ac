/*
 * Base for responses to multi-element writes. The status byte and written-dataset count come from
 * SoltedorStatusCountResponse, and the one-argument constructor requires no access rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs
{
    public abstract class SoltedorMultiElementWriteResponse : SoltedorStatusCountResponse
    {
        protected SoltedorMultiElementWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        protected SoltedorMultiElementWriteResponse(byte command)
            : this(command, SoltedorDialogAccessRightFlags.None)
        {
        }
    }
}
