/*
 * Holds the 12-byte device configuration and converts it to and from bytes: FillFromByteData and
 * BuildByteData walk the same fields in the same order, three single bytes, the activation byte,
 * two 16-bit flag words and four trailing bytes (1+1+1+1+2+2+4 = 12).
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Device configuration, 12 bytes (sollebex checks 12 for the write, 0xAF): the same fields, in the same
    /// order, as the parameter block of the long <see cref="AliveResponse"/>.
    /// </summary>
    public class DeviceParameterDataset : SoltedorDataset
    {
        public byte AccessTime { get; set; }

        public byte Res { get; set; }

        public byte EventOutputlevel { get; set; }

        public EventOutputActivation EventOutputActivation { get; set; }

        public FunctionUnlock FunctionUnlock { get; set; }

        public DeviceServiceTests DeactivatedDeviceFunctions { get; set; }

        public byte[] FutureUse { get; set; } = new byte[4];

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            AccessTime = reader.ReadByte();
            Res = reader.ReadByte();
            EventOutputlevel = reader.ReadByte();
            EventOutputActivation = (EventOutputActivation)reader.ReadByte();
            // Two bytes each; the enum casts keep any bits the enums do not name, so unknown flags
            // survive a read and write.
            FunctionUnlock = (FunctionUnlock)reader.ReadUInt16();
            DeactivatedDeviceFunctions = (DeviceServiceTests)reader.ReadUInt16();
            FutureUse = reader.ReadBytes(4);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(AccessTime);
            writer.Write(Res);
            writer.Write(EventOutputlevel);
            writer.Write((byte)EventOutputActivation);
            writer.Write((ushort)FunctionUnlock);
            writer.Write((ushort)DeactivatedDeviceFunctions);
            // Writes the array as it stands, so the dataset stays 12 bytes only while FutureUse
            // holds exactly 4 bytes.
            writer.Write(FutureUse);
        }
    }
}
