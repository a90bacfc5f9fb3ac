/*
 * Declares one-byte enums for device-variant characteristics, grouped by the Acm, Guard and Loq
 * prefixes; none declares a member, so each byte cast into one keeps its raw value and prints as a
 * number.
 */
namespace SOLTEDOR.Enums.Firmware
{
    // Merkmale der Gerätevarianten (je 1 Byte in Acm-, Guard- und LoqCharacteristicsData). Werte nicht bekannt.

    public enum AcmKmat : byte { }
    public enum AcmGeraetetyp : byte { }
    public enum AcmGehaeuse : byte { }
    public enum AcmAufputzRahmen : byte { }
    public enum AcmAbschaltungEreignisse : byte { }
    /// <summary>
    /// Guard group starts here; like the others each enum is byte-backed, so a cast from a single
    /// read byte fits exactly.
    /// </summary>
    public enum GuardKmat : byte { }
    public enum GuardAussenhaube : byte { }
    public enum GuardInnenhaube : byte { }
    public enum GuardZylinderEntfernung : byte { }
    public enum GuardFensterfarbe : byte { }
    public enum GuardLogo : byte { }
    public enum GuardDrueckerTyp : byte { }
    public enum GuardVierkantGroesse : byte { }
    public enum GuardTuerStaerke : byte { }
    public enum LoqKmat : byte { }
    public enum LoqFarbmarker : byte { }
    public enum LoqLogo : byte { }
    public enum LoqUserModus : byte { }
    public enum LoqMontageposition : byte { }
    public enum LoqAusfuehrung : byte { }
    public enum LoqHebel : byte { }
    public enum LoqKnaufAusfuehrung : byte { }
}
