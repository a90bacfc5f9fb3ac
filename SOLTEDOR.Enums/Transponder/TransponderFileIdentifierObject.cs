namespace SOLTEDOR.Enums.Transponder
{
    /// <summary>
    /// Objekt-Dateikennung: SOLTEDOR-Dateinummer XOR 0xFFFFFF00, z.B. 0x01 wird 0xFFFFFF01.
    /// </summary>
    public enum TransponderFileIdentifierObject : uint
    {
    }
}
