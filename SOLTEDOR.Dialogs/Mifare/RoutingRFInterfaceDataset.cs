/*
 * Holds the RF interface data of a routing entry: channel, address, a 2-byte sync word and 2
 * reserved bytes, 6 bytes in all. This matches the 6-byte fallback in RoutingInterfaceDataset.
 * GetInterfaceDaten joins the hex forms of the four parts into one string.
 */
using System.Linq;
using System.Text;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingRFInterfaceDataset : RoutingInterfaceDataset
    {
        public byte Channel { get; set; }

        public byte Address { get; set; }

        public byte[] SyncWord { get; set; }

        public byte[] Reserved { get; set; }

        public RoutingRFInterfaceDataset()
            : base()
        {
            Channel = 0x01;
            Address = 0x00;

            // Defaults are channel 1, address 0, sync word 0xFF 0xFF and zeroed reserved bytes.
            // RoutingDataset uses this type as its initial interface data.
            SyncWord = new byte[] { 0xff, 0xff };
            Reserved = new byte[2];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Channel);
            writer.Write(Address);
            // Both arrays are written as they stand and read back as 2 bytes each, so they must
            // keep that length.
            writer.Write(SyncWord);
            writer.Write(Reserved);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Channel = reader.ReadByte(); // Kanalnummer
            Address = reader.ReadByte(); // Address
            SyncWord = reader.ReadBytes(2); // Syncword
            Reserved = reader.ReadBytes(2); // reserved
        }

        public override string GetInterfaceDaten()
        {
            StringBuilder r = new StringBuilder();
            r.Append(HelpFunctions.Tools.TypConvertierungen.ByteToHexString(Channel));
            r.Append(HelpFunctions.Tools.TypConvertierungen.ByteToHexString(Address));
            r.Append(HelpFunctions.Tools.TypConvertierungen.ByteArrayToHexString(SyncWord, false, '.'));
            r.Append(HelpFunctions.Tools.TypConvertierungen.ByteArrayToHexString(Reserved, false, '.'));
            return r.ToString();
        }
    }
}
