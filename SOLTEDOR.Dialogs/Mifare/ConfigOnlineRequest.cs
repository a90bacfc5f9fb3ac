using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reads and writes the online (network) configuration (0xAA, "J6" in sollebex) with the 104-byte
    /// <see cref="ConfigOnlineDataset"/>. With Daten.Update Empty the device only answers with its data.
    /// </summary>
    public class ConfigOnlineRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xAA;

        public ConfigOnlineDataset Daten { get; set; }

        public ConfigOnlineRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable)
        {
            Daten = new ConfigOnlineDataset();
            // sollebex sends this command with at least 2000 ms (40 steps).
            Timeout = 40;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Daten);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Daten.FillFromByteData(reader);
        }
    }
}
