/*
 * Reply to PermissionClearRequest, built on StatusOnlySoltedorDialog, linked to it by the shared
 * 0x88 command value, and passing no access-right flags.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionClearResponse : StatusOnlySoltedorDialog
    {
        #region Constructors

        public PermissionClearResponse()
            : base(PermissionClearRequest.DialogCommand, 0)
        { }

        #endregion ctor

        private PermissionClearResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }
}
