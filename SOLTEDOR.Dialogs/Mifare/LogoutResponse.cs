/*
 * Reply to the logout request, built on StatusOnlySoltedorDialog, matched to it by reusing
 * LogoutRequest.DialogCommand, and passing no access-right flags.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class LogoutResponse : StatusOnlySoltedorDialog
    {
        #region Constructors

        public LogoutResponse()
            : base(LogoutRequest.DialogCommand, 0)
        { }

        #endregion ctor

        private LogoutResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }
}
