/*
 * Request with command code 169 whose Parameter byte acts as an on/off switch through Active; its
 * payload is just that byte.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class PermanentlyCloseCommandRequest : CommandRequest
    {
        public static byte DialogCommand = 169;

        public bool Active
        {
            // Only the value 1 reads as true, so a received 2 or 255 gives false; the setter
            // stores only 0 or 1.
            get { return Parameter == 1; }
            set
            {
                Parameter = 0;
                if (value)
                {
                    Parameter = 1;
                }
            }
        }

        public PermanentlyCloseCommandRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)707)
        {
        }

        private PermanentlyCloseCommandRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
