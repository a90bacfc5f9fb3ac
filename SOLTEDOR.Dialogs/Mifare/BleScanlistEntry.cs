/*
 * One scan-list record: the TypeAndSerial address, a 4-byte ObjectNumber, a signed RSSI and a
 * 6-byte BluetoothAddress, read and written in that order.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class BleScanlistEntry : SoltedorBinaryBase
    {
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            reader.ReadObject(TypeAndSerial);

            ObjectNumber = reader.ReadBytes(4);
            RSSI = reader.ReadSByte();
            BluetoothAddress = reader.ReadBytes(6);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TypeAndSerial);
            writer.Write(ObjectNumber);
            writer.Write(RSSI);
            writer.Write(BluetoothAddress);
        }

        public bool IsEmpty()
        {
            // An entry counts as empty when its address type is 0, whatever its other fields hold.
            return TypeAndSerial.AddressType == 0;
        }

        public SoltedorAddress TypeAndSerial { get; set; } = new SoltedorAddress();
        public byte[] ObjectNumber { get; set; } = new byte[4];
        /// <summary>
        /// Defaults to -128, the lowest value an sbyte can hold.
        /// </summary>
        public sbyte RSSI { get; set; } = sbyte.MinValue;
        public byte[] BluetoothAddress = new byte[6];
    }
}
