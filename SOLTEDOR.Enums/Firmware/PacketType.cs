namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Pakettyp im Paketkopf (1 Byte, SoltedorPacket). Bekannt aus dem Code: je drei Namen stehen für ein Bit
    /// (Signatur mit Nonce: ReliablePacket, NonceEncrypted, StrictCounterMode; Verschlüsselung: EncryptedData,
    /// Encrypted, Encryption), und 0x0400 heißt "nicht gesetzt, der Pakettyp der Verbindung gilt"
    /// (PacketNotInitialized = Layer7; passt nicht ins Byte und wird so nie gesendet).
    /// Die übrigen Bitwerte sind nicht bekannt und hier nur so vergeben, dass jeder Name sein eigenes Bit hat.
    /// </summary>
    [System.Flags]
    public enum PacketType
    {
        ReliablePacket = 0x01,
        NonceEncrypted = 0x01,
        StrictCounterMode = 0x01,

        EncryptedData = 0x02,
        Encrypted = 0x02,
        Encryption = 0x02,

        SEND_WITHOUT_RESPONSE = 0x04,
        REQUEST_WITHOUT_KNOWN_ANSWER = 0x08,
        SWITCH_TO_MASTER = 0x10,

        Response = 0x80,

        PacketNotInitialized = 0x0400,
        Layer7 = 0x0400
    }
}
