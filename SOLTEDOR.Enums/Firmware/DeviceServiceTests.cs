namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Deaktivierte Gerätefunktionen (2 Bytes im langen Alive). Einzelwerte nicht bekannt.
    /// </summary>
    [System.Flags]
    public enum DeviceServiceTests : ushort
    {
    }
}
