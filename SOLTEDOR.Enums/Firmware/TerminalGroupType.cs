namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Erweiterungstyp einer Terminalgruppe (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum TerminalGroupType : byte
    {
    }
}
