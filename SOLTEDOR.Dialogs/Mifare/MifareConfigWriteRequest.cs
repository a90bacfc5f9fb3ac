/*
 * Builds the 0xBA request that writes a MifareConfigDataset. The payload is the dataset's bytes
 * alone, with no status byte, and FillFromByteData parses the same layout back into Data.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareConfigWriteRequest : SoltedorDialog
    {
        #region Static/Const

        public static byte DialogCommand = 0xBA;

        #endregion Static/Const

        #region Properties

        public MifareConfigDataset Data { get; set; }

        #endregion Properties

        #region Constructors

        public MifareConfigWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi)
        {
            // Data starts as a new dataset whose arrays are already sized, so only the scalar
            // fields need setting before BuildByteData.
            Data = new MifareConfigDataset();
        }

        #endregion ctor

        private MifareConfigWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region Methods

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
			this.Data.BuildByteData(writer);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
			this.Data.FillFromByteData(reader);
        }
        #endregion //Methods
    }

}
