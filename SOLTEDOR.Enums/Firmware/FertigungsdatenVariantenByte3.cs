namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Variantenbyte 3 der Fertigungsdaten, eine ASCII-Hex-Ziffer (also höchstens 0xF). Die Bitwerte sind nicht
    /// bekannt und hier nur verschieden vergeben.
    /// </summary>
    [System.Flags]
    public enum FertigungsdatenVariantenByte3 : byte
    {
        SOLTEDORKabel = 0x1,
        PolizeiHaube = 0x2,
        VdS = 0x4
    }
}
