namespace SOLTEDOR.Enums.Transponder
{
    /// <summary>
    /// Dateinummern der SOLTEDOR-Dateien auf dem Transponder (wie SOLTEDORObject_01/_02/_04).
    /// </summary>
    public enum TransponderFileIdentifierSoltedor
    {
        KeyFile = 0x01,
        Config = 0x02,
        Blacklist = 0x04
    }
}
