namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Bauform aus den Fertigungsdaten, aus Varianten und Längen abgeleitet (nie auf der Leitung). Jeder Name hat
    /// sein eigenes Bit.
    /// </summary>
    [System.Flags]
    public enum FertigungsdatenBauform
    {
        Prototyp = 0x0001,
        Interbus = 0x0002,
        ICOM = 0x0004,
        DeckenKleber = 0x0008,
        EtagEnde = 0x0010,
        FluchtRettung = 0x0020,
        Warnung = 0x0040,
        Chemische = 0x0080,
        Optische = 0x0100,
        IntegralMelder = 0x0200,
        PoliceProtection = 0x0400,
        PassiverBrandmelder = 0x0800
    }
}
