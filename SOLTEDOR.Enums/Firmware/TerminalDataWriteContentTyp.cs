namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Inhalt der Terminaldaten (erstes Byte von 0xE3/0xE4). Die Werte sind nicht bekannt und hier fortlaufend
    /// vergeben.
    /// </summary>
    public enum TerminalDataWriteContentTyp : byte
    {
        TerminalGroups = 0x01,
        TimeoutTagReport = 0x02
    }
}
