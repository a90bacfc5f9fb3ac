namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Variantenbyte 2 der Fertigungsdaten, eine ASCII-Hex-Ziffer (also höchstens 0xF). Die Bitwerte sind nicht
    /// bekannt und hier nur verschieden vergeben.
    /// </summary>
    [System.Flags]
    public enum FertigungsdatenVariantenByte2 : byte
    {
        BWMZ = 0x1,
        Chemische = 0x2,
        Kopf = 0x4
    }
}
