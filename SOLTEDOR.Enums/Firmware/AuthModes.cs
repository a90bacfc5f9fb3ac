namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Authentifizierungsart einer Berechtigung (1 Byte). Die Werte sind nicht bekannt und hier fortlaufend
    /// vergeben.
    /// </summary>
    public enum AuthModes : byte
    {
        Desfire = 0x00,
        se_only = 0x01
    }
}
