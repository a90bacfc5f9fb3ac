/*
 * Request for command 0xB6 that writes MifarekeysDataset records, with 7 passed to the base class
 * as the most elements per request. Besides the Client0 and Client1 flags of the read request, it
 * also allows Client3, Client6 and Lmsi.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareKeysWriteRequest : SoltedorMultiElementWriteRequest<MifarekeysDataset>
    {
        #region Const/Statics

        public static byte DialogCommand = 0xB6;

        #endregion Const/Statics

        #region Constructors

        public MifareKeysWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client3 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi, 7)
        { }

        #endregion ctor

        private MifareKeysWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente)
            : base(command, accessRights, maxElemente)
		{}
	}
}
