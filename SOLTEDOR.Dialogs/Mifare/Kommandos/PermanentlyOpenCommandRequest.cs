using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    /// <summary>
    /// Request with command code 168 whose Parameter byte acts as an on/off switch through Active;
    /// its payload is just that byte.
    /// </summary>
    public class PermanentlyOpenCommandRequest : CommandRequest
    {
        public static byte DialogCommand = 168;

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

        public PermanentlyOpenCommandRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)707)
        {
        }

        private PermanentlyOpenCommandRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
