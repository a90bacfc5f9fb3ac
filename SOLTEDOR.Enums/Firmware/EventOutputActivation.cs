namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Aktivierung der Ereignisausgabe (1 Byte im langen Alive). Werte nicht bekannt.
    /// </summary>
    public enum EventOutputActivation : byte
    {
    }
}
