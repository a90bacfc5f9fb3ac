using System;
using System.Text;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// What a <see cref="ConfigOnlineRequest"/> changes; Empty (= READ_ONLY) only reads.
    /// The bit values are not known; Online_Funktionen is given the lowest.
    /// </summary>
    [Flags]
    public enum OnlineFunctionUpdate : byte
    {
        Empty = 0x00,
        READ_ONLY = 0x00,
        Online_Funktionen = 0x01
    }

    /// <summary>
    /// Online functions switched off. The bit value is not known.
    /// </summary>
    [Flags]
    public enum OnlineFunctionDisable : byte
    {
        DHCP = 0x01
    }

    /// <summary>
    /// Online configuration, 104 bytes as sollebex builds it: update 1, disable 1, MAC 6, device IP, subnet
    /// mask, gateway, DNS server and server IP at 4 bytes each (in address order), server name 64 (zero
    /// padded), then the ARP, DHCP and DNS check times at 4 bytes each, little-endian.
    /// </summary>
    public class ConfigOnlineDataset : SoltedorDataset
    {
        public OnlineFunctionUpdate Update { get; set; }
        public OnlineFunctionDisable Disable { get; set; }
        public byte[] MAC { get; set; } = new byte[6];
        public string Device_IP { get; set; } = "0.0.0.0";
        public string Device_Subnetmask { get; set; } = "0.0.0.0";
        public string Device_Gateway { get; set; } = "0.0.0.0";
        public string DNS_IP { get; set; } = "0.0.0.0";
        public string Server_IP { get; set; } = "0.0.0.0";
        public string Server_Name { get; set; } = "";
        public uint ARP_CheckTime { get; set; }
        public uint DHCP_CheckTime { get; set; }
        public uint DNS_CheckTime { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Update = (OnlineFunctionUpdate)reader.ReadByte();
            Disable = (OnlineFunctionDisable)reader.ReadByte();
            MAC = reader.ReadBytes(6);
            Device_IP = reader.ReadIPAddressToString();
            Device_Subnetmask = reader.ReadIPAddressToString();
            Device_Gateway = reader.ReadIPAddressToString();
            DNS_IP = reader.ReadIPAddressToString();
            Server_IP = reader.ReadIPAddressToString();
            Server_Name = reader.ReadString(64);
            ARP_CheckTime = reader.ReadUInt32();
            DHCP_CheckTime = reader.ReadUInt32();
            DNS_CheckTime = reader.ReadUInt32();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)Update);
            writer.Write((byte)Disable);
            writer.Write(MAC);
            writer.WriteIPAddress(Device_IP);
            writer.WriteIPAddress(Device_Subnetmask);
            writer.WriteIPAddress(Device_Gateway);
            writer.WriteIPAddress(DNS_IP);
            writer.WriteIPAddress(Server_IP);
            writer.WriteNullTerminatedAsciiString(Server_Name, 64);
            writer.Write(ARP_CheckTime);
            writer.Write(DHCP_CheckTime);
            writer.Write(DNS_CheckTime);
        }

        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.AddKeyValueLine("DHCP", Disable.HasFlag(OnlineFunctionDisable.DHCP) ? "off" : "on");
            sb.AddKeyValueLine("MAC", TypConvertierungen.ByteArrayToHexString(MAC, true, ':'));
            sb.AddKeyValueLine("Device_IP", Device_IP);
            sb.AddKeyValueLine("Device_Subnetmask", Device_Subnetmask);
            sb.AddKeyValueLine("Device_Gateway", Device_Gateway);
            sb.AddKeyValueLine("DNS_IP", DNS_IP);
            sb.AddKeyValueLine("Server_IP", Server_IP);
            sb.AddKeyValueLine("Server_Name", Server_Name);
            return sb.ToString();
        }
    }
}
