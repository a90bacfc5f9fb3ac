/*
 * Reply to MifareConfigWriteRequest, built on StatusOnlySoltedorDialog, tied to the request
 * through the shared 0xBA command value, and carrying no access-right flags.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareConfigWriteResponse : StatusOnlySoltedorDialog
    {
        #region Constructors

        public MifareConfigWriteResponse()
            : base(MifareConfigWriteRequest.DialogCommand, 0)
        { }

        #endregion ctor

        private MifareConfigWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }
    }

}
