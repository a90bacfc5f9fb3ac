namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Funkqualität (4 Bytes in der Antwort auf den RF-Qualitätstest). Werte nicht bekannt.
    /// </summary>
    public enum RfQualtiyValue : uint
    {
    }
}
