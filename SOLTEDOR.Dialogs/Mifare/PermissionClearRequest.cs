/*
 * Request for command 0x88, built on CommandOnlySOLTEDORDialog. PermissionClearResponse reuses its
 * command value, and it carries the Client0, Client1, Client6 and Lmsi flags, the same set that
 * PermissionCountRequest uses.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionClearRequest : CommandOnlySOLTEDORDialog
    {
        #region Static/Const

        public static byte DialogCommand = 0x88;

        #endregion Static/Const

        #region Constructors

        public PermissionClearRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi)
        { }

        #endregion ctor

        private PermissionClearRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }
}
