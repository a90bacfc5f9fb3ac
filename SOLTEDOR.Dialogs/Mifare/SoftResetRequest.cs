/*
 * Builds a request under command 0xB4 whose only payload is the soft reset mode as one byte. It is
 * allowed for user and service status and for any or a specific packet server source.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SoftResetRequest : SoltedorDialog
    {
        public Enums.Firmware.SoftResetMode ResetMode { get; set; }

        public SoftResetRequest()
            : base(0xB4, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceSpecificPaketserver
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusService)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The enum is cast to a single byte, and FillFromByteData casts the byte back without
            // checking that the value is defined.
            writer.Write((byte)ResetMode);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ResetMode = (Enums.Firmware.SoftResetMode)reader.ReadByte();
        }
    }
}
