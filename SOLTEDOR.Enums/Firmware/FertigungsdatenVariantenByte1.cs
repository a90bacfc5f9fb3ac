namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Variantenbyte 1 der Fertigungsdaten, eine ASCII-Hex-Ziffer (also höchstens 0xF). Die Bitwerte sind nicht
    /// bekannt und hier nur verschieden vergeben.
    /// </summary>
    [System.Flags]
    public enum FertigungsdatenVariantenByte1 : byte
    {
        DeckenKleber = 0x1,
        EtagEnde = 0x2,
        FluchtRettung = 0x4
    }
}
