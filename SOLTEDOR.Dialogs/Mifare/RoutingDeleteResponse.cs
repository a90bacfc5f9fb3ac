/*
 * Status-only answer to the routing delete request, bound to the same command byte 0x6D and
 * created without access rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingDeleteResponse : StatusOnlySoltedorDialog
    {
        public RoutingDeleteResponse()
            : base(RoutingDeleteRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
        }

        private RoutingDeleteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
