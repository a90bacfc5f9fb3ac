namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Art des Software-Resets (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum SoftResetMode : byte
    {
    }
}
