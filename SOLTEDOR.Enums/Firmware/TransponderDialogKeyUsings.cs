namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Welche Schlüssel ein Transponder-Schreibdialog benutzt (1 Byte). Werte nicht bekannt.
    /// </summary>
    public enum TransponderDialogKeyUsings : byte
    {
    }
}
