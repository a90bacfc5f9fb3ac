/*
 * Holds device production data and serializes its common prefix as ASCII text: four version values
 * as hex digits, a two-digit year after 2000 and a three-digit day. The reply classes and
 * ProductionDataSoltedorDataset read their own type and serial fields after this prefix. They then
 * use FillLengthsAndVariantsData and BuildLengthsAndVariantsData for the variant and length
 * section. BuildBauformEnum turns those values into Bauform, which BauformDescription renders as
 * text, and Koerpernummer is built from year, day, serial and type.
 */
using System.Text;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.ProductionData
{
    public class ProductionDataDataset : SoltedorDataset
    {
        public byte HardwareVersionMajor { get; set; }
        public byte HardwareVersionMinor { get; set; }
        public byte MechatronikVersionMajor { get; set; }
        public byte MechatronikVersionMinor { get; set; }
        /// <summary>
        /// Defaults to 2000, so an unset year gives a zero offset in BuildByteData.
        /// </summary>
        public int Produktionsjahr { get; set; }= 2000;
        public int Produktionstag { get; set; }
        public int GeraeteTyp { get; set; }
        public int ProduktionsSerienNummer { get; set; }
        public FertigungsdatenBauform Bauform { get; set; }
        public int AussenbauLaenge { get; set; }
        public int InnenbauLaenge { get; set; }
        public FertigungsdatenVariantenByte1 VariantenByte1 { get; set; }
        public FertigungsdatenVariantenByte2 VariantenByte2 { get; set; }
        public FertigungsdatenVariantenByte3 VariantenByte3 { get; set; }
        /// <summary>
        /// Three reserved bytes by default; the security PCB reply replaces them with two.
        /// </summary>
        public byte[] FutureUse { get; set; } = new byte[3];

        /// <summary>
        /// Recomputed from the current fields on every access.
        /// </summary>
        public string Koerpernummer => BuildKoerpernummer(Produktionsjahr, Produktionstag, ProduktionsSerienNummer, GeraeteTyp);

        /// <summary>
        /// Appends a space and a short code for each listed flag in a fixed order, so DeckenKleber
        /// with Chemische gives " DK CH" with its leading space. Prototyp, Interbus and ICOM are
        /// not checked here.
        /// </summary>
        public string BauformDescription
        {
            get
            {
                var sb = new StringBuilder();
                if (Bauform.HasFlag(FertigungsdatenBauform.DeckenKleber))
                {
                    sb.Append(" DK");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.EtagEnde))
                {
                    sb.Append(" EE");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.FluchtRettung))
                {
                    sb.Append(" FR");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.Warnung))
                {
                    sb.Append(" WR");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.Chemische))
                {
                    sb.Append(" CH");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.Optische))
                {
                    sb.Append(" OI");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.IntegralMelder))
                {
                    sb.Append(" IM");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.PoliceProtection))
                {
                    sb.Append(" PP");
                }
                if (Bauform.HasFlag(FertigungsdatenBauform.PassiverBrandmelder))
                {
                    sb.Append(" VdS BZ+");
                }

                if (sb.Length == 0)
                {
                    // Reached when none of the listed flags is set.
                    return "Basic";
                }
                return sb.ToString();
            }
        }

        public override void FillFromByteData(HelpFunctions.Tools.Binary.SoltedorBinaryReader reader)
        {
            // BuildByteData writes each version with a one-digit hex width, which holds values 0
            // to 15.
            HardwareVersionMajor = reader.ReadHexStringAsByte();
            HardwareVersionMinor = reader.ReadHexStringAsByte();
            MechatronikVersionMajor = reader.ReadHexStringAsByte();
            MechatronikVersionMinor = reader.ReadHexStringAsByte();
            // The two digits are an offset from 2000, so "23" gives 2023.
            Produktionsjahr = 2000 + reader.ReadAsciiDigitsAsInteger(2);
            Produktionstag = reader.ReadAsciiDigitsAsInteger(3);
        }

        public override void BuildByteData(HelpFunctions.Tools.Binary.SoltedorBinaryWriter writer)
        {
            writer.WriteNumberAsAsciiDigits(HardwareVersionMajor.ToString("X"), 1);
            writer.WriteNumberAsAsciiDigits(HardwareVersionMinor.ToString("X"), 1);
            writer.WriteNumberAsAsciiDigits(MechatronikVersionMajor.ToString("X"), 1);
            writer.WriteNumberAsAsciiDigits(MechatronikVersionMinor.ToString("X"), 1);
            // Inverse of the read: 2023 is written as "23".
            writer.WriteNumberAsAsciiDigits((Produktionsjahr - 2000).ToString(), 2);
            writer.WriteNumberAsAsciiDigits(Produktionstag.ToString(), 3);
        }

        /// <summary>
        /// Reads the variant and length section: three hex variant values, then the outer and inner
        /// lengths as three ASCII digits each. Callers run it after their own type and serial
        /// fields.
        /// </summary>
        public void FillLengthsAndVariantsData(HelpFunctions.Tools.Binary.SoltedorBinaryReader reader)
        {
            VariantenByte1 = (FertigungsdatenVariantenByte1)reader.ReadHexStringAsByte();
            VariantenByte2 = (FertigungsdatenVariantenByte2)reader.ReadHexStringAsByte();
            VariantenByte3 = (FertigungsdatenVariantenByte3)reader.ReadHexStringAsByte();
            AussenbauLaenge = reader.ReadAsciiDigitsAsInteger(3);
            InnenbauLaenge = reader.ReadAsciiDigitsAsInteger(3);
        }

        public void BuildLengthsAndVariantsData(HelpFunctions.Tools.Binary.SoltedorBinaryWriter writer)
        {
            // Same order and widths as FillLengthsAndVariantsData: one hex digit per variant and
            // three digits per length.
            writer.WriteNumberAsAsciiDigits(((byte)VariantenByte1).ToString("X1"), 1);
            writer.WriteNumberAsAsciiDigits(((byte)VariantenByte2).ToString("X1"), 1);
            writer.WriteNumberAsAsciiDigits(((byte)VariantenByte3).ToString("X1"), 1);
            writer.WriteNumberAsAsciiDigits(AussenbauLaenge.ToString(), 3);
            writer.WriteNumberAsAsciiDigits(InnenbauLaenge.ToString(), 3);
        }

        /// <summary>
        /// Length rules come first: outer length 27 adds Prototyp, inner 0 with outer above 0 adds
        /// Interbus, and inner 10 to 27 adds ICOM. So outer 27 with inner 0 gives Prototyp and
        /// Interbus. Each variant flag then maps to one Bauform flag, some under other names: BWMZ
        /// to Optische, Kopf to Warnung, SOLTEDORKabel to IntegralMelder, PolizeiHaube to
        /// PoliceProtection and VdS to PassiverBrandmelder.
        /// </summary>
        public static FertigungsdatenBauform BuildBauformEnum(FertigungsdatenVariantenByte1 variante1, FertigungsdatenVariantenByte2 variante2, FertigungsdatenVariantenByte3 variante3, int aussenLaenge, int innenLaenge)
        {     
            var bauform = (FertigungsdatenBauform)0;
            if(aussenLaenge == 27)
            {
                bauform |= FertigungsdatenBauform.Prototyp;
            }
            if (innenLaenge == 0 && aussenLaenge > 0)
            {
                bauform |= FertigungsdatenBauform.Interbus;
            }
            if (innenLaenge >= 10 && innenLaenge <= 27)
            {
                bauform |= FertigungsdatenBauform.ICOM;
            }
            if (variante1.HasFlag(FertigungsdatenVariantenByte1.DeckenKleber))
            {
                bauform |= FertigungsdatenBauform.DeckenKleber;
            }
            if (variante1.HasFlag(FertigungsdatenVariantenByte1.EtagEnde))
            {
                bauform |= FertigungsdatenBauform.EtagEnde;
            }
            if (variante1.HasFlag(FertigungsdatenVariantenByte1.FluchtRettung))
            {
                bauform |= FertigungsdatenBauform.FluchtRettung;
            }
            if (variante2.HasFlag(FertigungsdatenVariantenByte2.BWMZ))
            {
                bauform |= FertigungsdatenBauform.Optische;
            }
            if (variante2.HasFlag(FertigungsdatenVariantenByte2.Chemische))
            {
                bauform |= FertigungsdatenBauform.Chemische;
            }
            if (variante2.HasFlag(FertigungsdatenVariantenByte2.Kopf))
            {
                bauform |= FertigungsdatenBauform.Warnung;
            }
            if (variante3.HasFlag(FertigungsdatenVariantenByte3.SOLTEDORKabel))
            {
                bauform |= FertigungsdatenBauform.IntegralMelder;
            }
            if (variante3.HasFlag(FertigungsdatenVariantenByte3.PolizeiHaube))
            {
                bauform |= FertigungsdatenBauform.PoliceProtection;
            }
            if (variante3.HasFlag(FertigungsdatenVariantenByte3.VdS))
            {
                bauform |= FertigungsdatenBauform.PassiverBrandmelder;
            }
            return bauform;
        }

        /// <summary>
        /// Joins the last two digits of the four-digit year, the day as three digits and the serial
        /// as three digits. It then adds the device type as two hex digits unless the type is
        /// Zentrale or ZentraleRfnm. Year 2023, day 45, serial 7 and type 0x1A give "230450071A"; a
        /// serial above 999 adds digits, since D3 only pads.
        /// </summary>
        public static string BuildKoerpernummer(int produktionsjahr, int produktionstag, int produktionsSerienNummer, int geraetTyp)
        {
            var sb = new StringBuilder();
            sb.Append(produktionsjahr.ToString("D4").Substring(2, 2));
            sb.Append(produktionstag.ToString("D3"));
            sb.Append(produktionsSerienNummer.ToString("D3"));
            if (geraetTyp != (int)SoltedorGeraeteTyp.ZentraleRfnm && geraetTyp != (int)SoltedorGeraeteTyp.Zentrale)
            {
                sb.Append(geraetTyp.ToString("X2"));
            }
            return sb.ToString();
        }
    }
}
