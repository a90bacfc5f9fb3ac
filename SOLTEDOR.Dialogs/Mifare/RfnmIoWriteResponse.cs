/*
 * Status-only answer to the RFNM I/O write request, keyed to command byte 0xe5 taken from
 * RfnmIoWriteRequest. RfnmIoWriteRequest_2_6 declares the same byte.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RfnmIoWriteResponse : StatusOnlySoltedorDialog
    {
        public RfnmIoWriteResponse()
            : base(RfnmIoWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
        }

        private RfnmIoWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
