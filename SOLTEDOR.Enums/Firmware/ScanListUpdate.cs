namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Stand der Bluetooth-Scanliste (1 Byte im langen Alive). Werte nicht bekannt.
    /// </summary>
    public enum ScanListUpdate : byte
    {
    }
}
