/*
 * Names the packet-type byte reported with each scan response, so it can be compared and logged.
 */
namespace Soltedor.Communication.BluetoothDongle
{
    public enum BlePacketType
    {
        Connectable = 0x00,
        NonConnectable = 0x02,
        ScanResponse = 0x04,
        Discoverable = 0x06
    }
}
