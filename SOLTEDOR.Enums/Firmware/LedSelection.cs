namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Auswahl der LEDs (2 Bytes im SwitchLedStateRequest). Werte nicht bekannt.
    /// </summary>
    [System.Flags]
    public enum LedSelection : ushort
    {
    }
}
