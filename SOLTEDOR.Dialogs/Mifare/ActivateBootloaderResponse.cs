/*
 * Answer to the bootloader activation request. It shares command 0x2B through
 * ActivateBootloaderRequest.DialogCommand, needs no access rights, and carries only the status
 * byte.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Antwort auf eine BootloaderActivationRequest
    /// </summary>
    public class ActivateBootloaderResponse : StatusOnlySoltedorDialog
    {
        /// <summary>
        /// Erstellt ein Bootloader-Acitvation-Response-Objekt
        /// </summary>
        public ActivateBootloaderResponse()
            : base(ActivateBootloaderRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
        }

        private ActivateBootloaderResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
