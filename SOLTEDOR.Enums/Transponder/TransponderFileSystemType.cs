namespace SOLTEDOR.Enums.Transponder
{
    /// <summary>
    /// Wie die Dateien auf dem Transponder angesprochen werden: Offset (Sektoren, Mifare Classic)
    /// oder Address (Dateinummern, DESFire).
    /// </summary>
    public enum TransponderFileSystemType
    {
        None,
        Address,
        Offset
    }
}
