namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Zustand der Sonderfunktionen in der Antwort auf ein Türkommando (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum SpecialFunctionState : byte
    {
    }
}
