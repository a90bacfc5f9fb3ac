namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Modus des Firmware-Update-Starts (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum StartFirmwareUpdateMode : byte
    {
    }
}
