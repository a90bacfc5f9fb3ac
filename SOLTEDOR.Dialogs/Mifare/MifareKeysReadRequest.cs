/*
 * Request for command 0xB7 that reads Mifare key records. It builds on SoltedorCountOffsetRequest
 * and is limited to the Client0 and Client1 flags, fewer than MifareKeysWriteRequest allows.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareKeysReadRequest : SoltedorCountOffsetRequest
    {
        #region Const/Statics

        public static byte DialogCommand = 0xB7;

        #endregion Const/Statics

        #region Constructors

        public MifareKeysReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1)
        { }

        #endregion ctor

        private MifareKeysReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }
}
