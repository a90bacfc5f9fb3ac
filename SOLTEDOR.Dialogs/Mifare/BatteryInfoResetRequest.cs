using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reads the battery record (0xB1, "Q6" in sollebex) with one data byte: Index 1 only reads (the
    /// default sollebex sends), 0 resets the record.
    /// </summary>
    public class BatteryInfoResetRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xB1;

        public byte Index { get; set; } = 1;

        public BatteryInfoResetRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Index);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Index = reader.ReadByte();
        }
    }
}
