namespace SOLTEDOR.Enums.Sps
{
    /// <summary>
    /// Schaltcharakteristik eines Eingangs der I/O-Konfiguration (1 Byte). Die Werte sind nicht bekannt und
    /// hier fortlaufend vergeben.
    /// </summary>
    public enum IoConfigInputCharacteristic : byte
    {
        NO_FUNCTION = 0x00,
        NormallyOpen = 0x01
    }
}
