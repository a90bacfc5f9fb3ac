namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Kryptoart einer DESFire-Anwendung (1 Byte): 0x00 DES/TripleDES (8-Byte-Schlüssel), 0xAA 3kTDES (24), 0xAE
    /// AES (16). Bei None werden Kryptobyte und Schlüssel nicht gesendet; sein Wert ist nicht bekannt und hier
    /// einer, den keine Kryptoart hat.
    /// </summary>
    public enum DesfireCryptoType : byte
    {
        None = 0xFF
    }
}
