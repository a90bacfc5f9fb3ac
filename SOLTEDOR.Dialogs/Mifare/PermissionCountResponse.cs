/*
 * Parses the reply to PermissionCountRequest as a status byte followed by a PermissionCountDataset
 * holding Count and CountMax.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionCountResponse : SoltedorDialog
    {
        public PermissionCountDataset Data { get; set; }

        public PermissionCountResponse() : base(PermissionCountRequest.DialogCommand, 0)
        {
            // Data is created up front so that FillFromByteData can fill it in place.
            Data = new PermissionCountDataset();
        }

        private PermissionCountResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region SoltedorLib.Dialog
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The status byte is consumed before the dataset reads its two 16-bit values.
            this.ReadStatusByte(reader);
            this.Data.FillFromByteData(reader);
        }
        #endregion
    }
}
