/*
 * Parses the reply to MifareConfigReadRequest as a status byte followed by one
 * MifareConfigDataset.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareConfigReadResponse : SoltedorDialog
    {
        public MifareConfigDataset Data { get; set; }

        public MifareConfigReadResponse()
            : base(MifareConfigReadRequest.DialogCommand, 0)
        {
            // Data is created here so that FillFromByteData can fill it in place.
            Data = new MifareConfigDataset();
        }

        private MifareConfigReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region SoltedorLib.Dialog
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The status byte must be read first, and the dataset then consumes its fixed field
            // layout from the remaining bytes.
            this.ReadStatusByte(reader);
            this.Data.FillFromByteData(reader);
        }
        #endregion
    }

}
