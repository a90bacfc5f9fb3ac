namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Art des Logouts (1 Byte im LogoutRequest).
    /// </summary>
    public enum LogoutHandling : byte
    {
        Normal = 0x00,
        NORMAL = 0x00
    }
}
