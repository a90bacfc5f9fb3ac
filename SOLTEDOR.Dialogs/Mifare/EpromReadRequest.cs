using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reads a block of the device EEPROM (0x82, "B4" in sollebex): 5 data bytes, the length first, then the
    /// offset in 4 bytes, as in the EEPROM write (0x81).
    /// </summary>
    public class EpromReadRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0x82;

        public byte Length { get; set; }

        public int Offset { get; set; }

        public EpromReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Length);
            writer.Write((uint)Offset);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Length = reader.ReadByte();
            Offset = (int)reader.ReadUInt32();
        }
    }
}
