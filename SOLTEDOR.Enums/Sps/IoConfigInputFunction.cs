namespace SOLTEDOR.Enums.Sps
{
    /// <summary>
    /// Funktion eines Eingangs der I/O-Konfiguration (1 Byte). Nur NO_FUNCTION ist bekannt.
    /// </summary>
    public enum IoConfigInputFunction : byte
    {
        NO_FUNCTION = 0x00
    }
}
