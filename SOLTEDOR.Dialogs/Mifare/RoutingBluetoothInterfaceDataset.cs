/*
 * Holds the interface data of a Bluetooth routing entry: a 6-byte device address, written and read
 * as raw bytes. GetInterfaceDaten and ToString both show it as a hex string with '.' separators.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingBluetoothInterfaceDataset : RoutingInterfaceDataset
    {
        public byte[] BluetoothAddress { get; set; }

        public RoutingBluetoothInterfaceDataset()
            : base()
        {
            BluetoothAddress = new byte[6];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Written as it stands, so it must stay 6 bytes long to match the fixed 6-byte read.
            writer.Write(BluetoothAddress);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            BluetoothAddress = reader.ReadBytes(6);
        }

        public override string GetInterfaceDaten()
        {
            return TypConvertierungen.ByteArrayToHexString(BluetoothAddress, false, '.');
        }

        public override string ToString()
        {
            return TypConvertierungen.ByteArrayToHexString(BluetoothAddress, false, '.');
        }
    }
}
