/*
 * Holds one device's answer to a discovery broadcast and converts it to and from the binary
 * payload of dialog 0x0F. The payload is an IP address, a port, four version parts and a DNS name.
 * BuildByteData and FillFromByteData walk the fields in the same order, so a change to one must be
 * mirrored in the other. GetVersionAsString and SetVersionFromString convert the four version
 * parts to and from one dotted string.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SlaveDiscoveryBroadcastResponse : SoltedorDialog
    {
        public static byte DialogCommand = 0x0F;

        public string IPAddress { get; set; }
        public ushort Port { get; set; }
        public ushort VersionMajor { get; set; }
        public ushort VersionMinor { get; set; }
        public ushort VersionRelease { get; set; }
        public uint VersionRevision { get; set; }
        public string DnsName { get; set; }

        public SlaveDiscoveryBroadcastResponse()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.AlwaysAllowResponse)
        {
        }
        private SlaveDiscoveryBroadcastResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public string GetVersionAsString()
        {
            return VersionMajor + "." + VersionMinor + "." + VersionRelease + "." + VersionRevision;
        }

        public void SetVersionFromString(string version)
        {
            if (String.IsNullOrEmpty(version))
            {
                throw new ArgumentNullException("version", "Version war nicht gefüllt.");
            }
            // Needs exactly four dot-separated parts, so "1.2.3" is rejected. A part that does not
            // parse makes the Parse call throw, and any parts assigned before it stay changed.
            string[] components = version.Split('.');
            if (components.Length != 4)
            {
                throw new ArgumentException("Version enthielt nicht 4  Komponenten", "version");
            }
            VersionMajor = ushort.Parse(components[0]);
            VersionMinor = ushort.Parse(components[1]);
            VersionRelease = ushort.Parse(components[2]);
            // Only the revision is parsed as uint, so it alone may exceed 65535.
            VersionRevision = uint.Parse(components[3]);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.WriteIPAddress(IPAddress);
            writer.Write(Port);
            writer.Write(VersionMajor);
            writer.Write(VersionMinor);
            writer.Write(VersionRelease);
            writer.Write(VersionRevision);
            // The name goes into a field sized 64, and FillFromByteData reads it back with the
            // same size.
            writer.WriteNullTerminatedAsciiString(DnsName, 64);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            IPAddress = reader.ReadIPAddressToString();
            Port = reader.ReadUInt16();
            VersionMajor = reader.ReadUInt16();
            VersionMinor = reader.ReadUInt16();
            VersionRelease = reader.ReadUInt16();
            VersionRevision = reader.ReadUInt32();
            DnsName = reader.ReadString(64);
        }

    }
}
