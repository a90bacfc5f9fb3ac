/*
 * Holds the interface data of an Ethernet routing entry, an IP address kept as a string and a
 * port, and converts them through the IP and port helpers of the binary reader and writer.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;
using System.Net;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingEthernetInterfaceDataset : RoutingInterfaceDataset
    {
        public string IPAddresse { get; set; }
        public ushort Port { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.WriteIPAddress(IPAddresse);
            writer.WritePort(Port);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            IPAddresse = reader.ReadIPAddressToString();
            Port = reader.ReadPort();
        }

        public override string GetInterfaceDaten()
        {
            // IPAddress.Parse throws while IPAddresse is null or not a valid address, and an IPv6
            // address yields 16 bytes rather than 4.
            return TypConvertierungen.ByteArrayToHexString(IPAddress.Parse(IPAddresse).GetAddressBytes(), false, '.') +
            TypConvertierungen.IntToHexString(Port, 2);
        }

        public override string ToString()
        {
            return IPAddresse + ":" + Port.ToString();
        }
    }
}
