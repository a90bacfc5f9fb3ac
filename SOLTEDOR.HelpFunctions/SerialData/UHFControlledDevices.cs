namespace SOLTEDOR.HelpFunctions.Tools.SerialData
{
    /// <summary>
    /// System-IDs der UHF-gesteuerten Geräte (Byte-Werte).
    /// </summary>
    public static class UHFControlledDevices
    {
        public const byte None = 0;
    }
}
