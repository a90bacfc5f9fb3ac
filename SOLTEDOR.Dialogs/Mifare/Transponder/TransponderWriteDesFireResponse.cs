/*
 * Reply to the DESFire transponder write, with command code 235 and no access-right flags;
 * FillFromByteData reads only the status byte.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    public class TransponderWriteDesFireResponse : SoltedorDialog
    {
        public TransponderWriteDesFireResponse()
            : base(TransponderWriteDesFireRequest.DialogCommand, 0)
        {
        }

        private TransponderWriteDesFireResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
        }
    }
}
