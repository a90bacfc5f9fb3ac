namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Freigeschaltete Funktionen (2 Bytes im langen Alive und in der Bluetooth-Werbung). Nur "none" ist bekannt.
    /// </summary>
    [System.Flags]
    public enum FunctionUnlock : ushort
    {
        none = 0x0000
    }
}
