/*
 * Passes FirmwarePackageUploadRequest.DialogCommand to the base, so the reply to each chunk upload
 * shares the request's command byte.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Status-only reply to one chunk upload.
    /// </summary>
    public class FirmwarePackageUploadResponse : StatusOnlySoltedorDialog
    {
        #region Constructors

        public FirmwarePackageUploadResponse()
            : base(FirmwarePackageUploadRequest.DialogCommand)
        {
        }

        private FirmwarePackageUploadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        #endregion
    }
}
