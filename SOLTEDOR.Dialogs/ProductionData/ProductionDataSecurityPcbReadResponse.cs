/*
 * Parses the security PCB production reply (0x39): the status byte and common prefix through the
 * base, then a two-digit hex device type and a four-digit hex serial. Next come the variants and
 * lengths, an 8-character body label and 2 reserved bytes. Bauform is derived last; BuildByteData
 * writes the same fields in the same order, but not Bauform.
 */
using System.Text.RegularExpressions;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.ProductionData
{
    public class ProductionDataSecurityPcbReadResponse : ProductionDataReadResponseBase
    {
        public ProductionDataSecurityPcbReadResponse()
            : base(ProductionDataSecurityPcbReadRequest.DialogCommand, default(SoltedorDialogAccessRightFlags))
        {
            // This layout has 2 reserved bytes, not the 3 of the SOLTEDOR layout.
            Data.FutureUse = new byte[2];
        }

        private ProductionDataSecurityPcbReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        /// <summary>
        /// Matches four captured digits, two skipped digits, then captured word characters,
        /// allowing trailing '?'. Raw "20230100" gives year 2023 with variant "00", which is
        /// dropped, while "202301AB" keeps "AB". A label that does not match returns an empty
        /// string.
        /// </summary>
        public string KoerperBeschriftung
        {
            get
            {
                var koerpernummer = Regex.Match(KoerperBeschriftungRawBytes, @"^(\d\d\d\d)\d\d(\w*)\?*$", RegexOptions.IgnoreCase);
                if (koerpernummer.Success)
                {
                    var jahr = int.Parse(koerpernummer.Groups[1].Value);
                    string variante = koerpernummer.Groups[2].Value != "00" ? koerpernummer.Groups[2].Value : "";
                    return $"{jahr}ENiQ {variante}";
                }
                return "";
            }
        }

        public string KoerperBeschriftungRawBytes { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadFirstIndependentData(reader);
            Data.GeraeteTyp = reader.ReadAsciiDigitsAsHex(2);
            Data.ProduktionsSerienNummer = reader.ReadHexStringAsInteger(4);
            Data.FillLengthsAndVariantsData(reader);
            KoerperBeschriftungRawBytes = reader.ReadBytesAsAscii(8);
            Data.FutureUse = reader.ReadBytes(2);
            // Runs after FillLengthsAndVariantsData, because it needs the variant and length
            // values read there.
            Data.Bauform = ProductionDataDataset.BuildBauformEnum(Data.VariantenByte1, Data.VariantenByte2, Data.VariantenByte3, Data.AussenbauLaenge, Data.InnenbauLaenge);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            // Data goes to the writer at the point where FillFromByteData reads the common prefix.
            writer.Write(Data);
            writer.WriteNumberAsAsciiDigits(Data.GeraeteTyp.ToString("X2"), 2);
            writer.WriteNumberAsAsciiDigits(Data.ProduktionsSerienNummer.ToString("X"), 4);
            Data.BuildLengthsAndVariantsData(writer);
            writer.WriteAsciiAsBytes(KoerperBeschriftungRawBytes, 8);
            writer.Write(Data.FutureUse);
        }
    }
}
