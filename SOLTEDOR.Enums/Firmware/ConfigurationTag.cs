namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Tag eines TLV-Konfigurationseintrags (1 Byte); zusammen mit dem Subtag Schlüssel subTag + tag * 256. Werte
    /// nicht bekannt.
    /// </summary>
    public enum ConfigurationTag : byte
    {
    }
}
