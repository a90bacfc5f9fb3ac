/*
 * Holds one routing entry and converts it to and from bytes in a fixed order: address, 32-byte
 * public key, alive time, crypto, signature, nonce, rights, interface type byte, interface
 * dataset, 32-byte shared key and two counters. The interface type byte, read just before the
 * interface dataset, decides through RoutingInterfaceDataset.CreateRoutingInterfaceDatensatz which
 * subclass parses that dataset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingDataset : SoltedorDataset
    {

        public SoltedorAddress TypUndSeriennummer { get; set; }
        public byte[] PublicKey { get; set; }
        public int AliveTime { get; set; }
        public byte Crypto { get; set; }
        public byte Signature { get; set; }
        public byte Nonce { get; set; }
        public RoutingRight Rights { get; set; }
        public byte Interface { get; set; }
        public RoutingInterfaceDataset InterfaceDaten { get; set; }
        public byte[] SharedKey { get; set; }
        public int DownloadCount { get; set; }
        public int UploadCount { get; set; }

        public RoutingDataset()
        {
            TypUndSeriennummer = new SoltedorAddress();
            PublicKey = new byte[32];
            AliveTime = 0;
            Crypto = 0;
            Signature = 0;
            Nonce = 0;
            Rights = RoutingRight.NoRights;
            Interface = 0;
            InterfaceDaten = new RoutingRFInterfaceDataset();
            SharedKey = new byte[32];
            DownloadCount = 0;
            UploadCount = 0;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TypUndSeriennummer);
            writer.Write(PublicKey);
            // The int properties go out as unsigned 32-bit values. In an unchecked context a
            // negative int becomes a large unsigned number; for example, -1 is written as
            // 0xFFFFFFFF.
            writer.Write((uint)AliveTime);
            writer.Write(Crypto);
            writer.Write(Signature);
            writer.Write(Nonce);
            writer.Write((byte)Rights);
            writer.Write(Interface);
            // Written without regard to Interface, so Interface must name the type of
            // InterfaceDaten; otherwise a reader picks another subclass for these bytes.
            writer.Write(InterfaceDaten);
            writer.Write(SharedKey);
            writer.Write((uint)DownloadCount);
            writer.Write((uint)UploadCount);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TypUndSeriennummer = reader.ReadObject(TypUndSeriennummer) as SoltedorAddress;
            PublicKey = reader.ReadBytes(32);
            // Reading back reverses the cast: in an unchecked context, values above 2147483647
            // come out negative.
            AliveTime = (int)reader.ReadUInt32();
            Crypto = reader.ReadByte();
            Signature = reader.ReadByte();
            Nonce = reader.ReadByte();
            Rights = (RoutingRight)reader.ReadByte();
            Interface = reader.ReadByte();
            InterfaceDaten = reader.ReadObject(RoutingInterfaceDataset.CreateRoutingInterfaceDatensatz(Interface)) as RoutingInterfaceDataset;
            SharedKey = reader.ReadBytes(32);
            DownloadCount = (int)reader.ReadUInt32();
            UploadCount = (int)reader.ReadUInt32();
        }
    }
}
