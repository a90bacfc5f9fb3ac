/*
 * Dialog with command 0x00 and no payload handling of its own, requiring Master, Service,
 * Confidential and SecureIdentNoConfidentAESAccess rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs
{
    public class EmptySoltedorDialog : SoltedorDialog
    {
        public EmptySoltedorDialog()
            : base(0x00, SoltedorDialogAccessRightFlags.Master | SoltedorDialogAccessRightFlags.Service | SoltedorDialogAccessRightFlags.Confidential | SoltedorDialogAccessRightFlags.SecureIdentNoConfidentAESAccess)
        {
        }

        /// <summary>
        /// Takes any command and rights, but being private it can only be used from inside this
        /// class.
        /// </summary>
        private EmptySoltedorDialog(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights) { }
    }
}
