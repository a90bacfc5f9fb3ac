/*
 * Request under command 0xBF whose only payload is the special transponder type as one byte. It is
 * allowed for user status from any packet server source. FillFromByteData casts the byte back to
 * the enum.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderClearRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xBF;

        public Enums.Firmware.SpecialTransponderType SpecialTransponderType { get; set; }

        public SpecialTransponderClearRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private SpecialTransponderClearRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The enum is written as a single byte, so only values that fit in a byte survive.
            writer.Write((byte)SpecialTransponderType);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SpecialTransponderType = (Enums.Firmware.SpecialTransponderType)reader.ReadByte();
        }
    }
}
