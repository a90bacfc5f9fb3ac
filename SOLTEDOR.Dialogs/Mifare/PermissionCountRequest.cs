/*
 * Request for command 0x89, built on CommandOnlySOLTEDORDialog, with the same flags as
 * PermissionClearRequest. Its reply, PermissionCountResponse, reuses the command value and carries
 * a PermissionCountDataset after the status byte.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionCountRequest : CommandOnlySOLTEDORDialog
    {
        #region Static/Const

        public static byte DialogCommand = 0x89;

        #endregion Static/Const

        #region Constructors

        public PermissionCountRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi)
        { }

        #endregion ctor

        private PermissionCountRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }
}
