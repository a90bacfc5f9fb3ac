/*
 * Reuses the whole AliveResponse layout, parsing and serialization under command 0x61, with
 * terminal-side access rights.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class AutoAliveRequest : AliveResponse
    {
        public AutoAliveRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Terminal | SoltedorDialogAccessRightFlags.PortableReader_3|SoltedorDialogAccessRightFlags.DeviceThatSignsChallenges)
        {
        }

        private AutoAliveRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
             : base(command, accessRights)
        {
        }

        /// <summary>
        /// Empty override: this message has no leading status byte, so the inherited
        /// FillFromByteData starts directly at TypUID.
        /// </summary>
        protected override void ReadStatusByte(SoltedorBinaryReader reader)
        {
        }

        public static byte DialogCommand = 0x61;
    }
}
