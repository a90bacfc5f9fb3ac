/*
 * Base and fallback dataset for the interface part of a routing entry.
 * CreateRoutingInterfaceDatensatz maps the interface type byte to the RF or Ethernet subclass and
 * any other byte to this class, which reads 6 raw bytes and writes a zero placeholder.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingInterfaceDataset : SoltedorDataset
    {
        public byte[] RawData { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.WriteIntAsBytes(0, 6);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            RawData = reader.ReadBytes(6);
        }

        public static RoutingInterfaceDataset CreateRoutingInterfaceDatensatz(byte typ)
        {
            switch (typ)
            {
                case ((byte)RoutingInterface.RF):
                    return new RoutingRFInterfaceDataset();
                case ((byte)RoutingInterface.Ethernet):
                    return new RoutingEthernetInterfaceDataset();
                default:
                    return new RoutingInterfaceDataset();
            }
        }

        public virtual string GetInterfaceDaten()
        {
            // Subclasses override this; the fallback returns an empty string.
            return string.Empty;
        }
    }
}
