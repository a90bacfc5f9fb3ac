/*
 * Reply to the classic transponder write, with command code 236 and no access-right flags;
 * FillFromByteData reads only the status byte and nothing after it.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    public class TransponderWriteClassicResponse : SoltedorDialog
    {
        public TransponderWriteClassicResponse()
            : base(TransponderWriteClassicRequest.DialogCommand, 0)
        {
        }

        private TransponderWriteClassicResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
        }
    }
}
