namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Typ eines Sondertransponders (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum SpecialTransponderType : byte
    {
    }
}
