/*
 * DESFire variant of the transponder write request, with command code 235. It uses the base field
 * layout and buffer sizes unchanged: a 3-byte application ID, 16-byte keys and 144 data bytes.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    public class TransponderWriteDesFireRequest : TransponderWriteRequest
    {
        public static byte DialogCommand = 235;

        public TransponderWriteDesFireRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)579)
        {
        }

        private TransponderWriteDesFireRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
