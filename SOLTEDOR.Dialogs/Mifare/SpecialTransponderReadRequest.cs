/*
 * Asks under command 0xBD for the special transponders of one type, sent as a single byte, from
 * any packet server source. It overrides only BuildByteData, since it is only ever sent.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderReadRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xBD;

        public Enums.Firmware.SpecialTransponderType SpecialTransponderType { get; set; }

        public SpecialTransponderReadRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }
        private SpecialTransponderReadRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)SpecialTransponderType);
        }
    }
}
