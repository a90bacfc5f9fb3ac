/*
 * After the inherited prefix, reads a two-digit hex device type, a three-digit hex serial, and one
 * hex value each for the RFID and manufacturer marks. Then come the variant and length section and
 * 3 reserved bytes; BuildByteData writes them back in the same order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.ProductionData
{
    /// <summary>
    /// Production data layout of the SOLTEDOR device, read with command 0x51. It continues after
    /// the common prefix of the base class.
    /// </summary>
    public class ProductionDataSoltedorDataset : ProductionDataDataset
    {
        public byte KennungRFID { get; set; }
        public byte KennungHersteller { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            base.FillFromByteData(reader);
            GeraeteTyp = reader.ReadAsciiDigitsAsHex(2);
            // Zentrale is stored as ZentraleRfnm, so a later BuildByteData writes the ZentraleRfnm
            // code; Koerpernummer leaves out both types anyway.
            if(GeraeteTyp==(int)SoltedorGeraeteTyp.Zentrale)
            {
                GeraeteTyp = (int)SoltedorGeraeteTyp.ZentraleRfnm;
            }
            ProduktionsSerienNummer = reader.ReadHexStringAsInteger(3);
            KennungRFID = reader.ReadHexStringAsByte();
            KennungHersteller = reader.ReadHexStringAsByte();
            FillLengthsAndVariantsData(reader);
            FutureUse = reader.ReadBytes(3);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            base.BuildByteData(writer);
            writer.WriteNumberAsAsciiDigits(GeraeteTyp.ToString("X2"), 2);
            writer.WriteNumberAsAsciiDigits(ProduktionsSerienNummer.ToString("X"), 3);
            // Keeps only the low hex digit: 0x1B formats as "1B", and only "B" is written.
            writer.WriteNumberAsAsciiDigits(KennungRFID.ToString("X2").Substring(1,1), 1);
            writer.WriteNumberAsAsciiDigits(KennungHersteller.ToString("X2").Substring(1,1), 1);
            BuildLengthsAndVariantsData(writer);
            writer.Write(FutureUse);
        }
    }
}
