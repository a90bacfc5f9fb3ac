/*
 * Request with command 0x63 that carries no payload: BuildByteData only flushes the writer, and
 * FillFromByteData reads nothing before handing the reader to CheckReaderAfterReading.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class AliveTriggerRequest : SoltedorDialog
    {
        public AliveTriggerRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Terminal | SoltedorDialogAccessRightFlags.PortableReader_3|SoltedorDialogAccessRightFlags.DeviceThatSignsChallenges)
        {
        }

        private AliveTriggerRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
             : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Flush();
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // No fields are consumed first, so any bytes present are left for that check.
            CheckReaderAfterReading(reader);
        }

        public static byte DialogCommand = 0x63;
    }
}
