namespace SOLTEDOR.Enums.Transponder
{
    /// <summary>
    /// Typenkennung eines Transponders (1 Byte auf dem Transponder und im Protokoll).
    /// Bekannte Werte: 0x08 Mifare Classic 1K, 0x18 Mifare Classic 4K, 0x09 Mifare DESFire EV1,
    /// iClass 0xA8-0xAE, LEGIC (alt) / MIM 0xB1-0xB5, CEPAS 0xB8. Die übrigen Werte sind nicht bekannt;
    /// sie sind hier nur fortlaufend vergeben, damit jeder Typ einen eigenen Wert hat.
    /// </summary>
    public enum TransponderTypeIdentifier
    {
        NULL = 0x00,
        BAP_FIRST_GENERATION = 0x01,
        Mifare_1K = 0x08,
        Mifare_DF = 0x09,
        Mifare_S70 = 0x18,
        Mifare_1KUID7 = 0x02,
        Mifare_S70UID7 = 0x03,
        Mifare_XMTC = 0x04,
        Mifare_DF256 = 0x05,
        Mifare_DF2K = 0x06,
        Mifare_DF4K = 0x07,
        Mifare_DF8K = 0x0A,
        Mifare_DF2KEV2 = 0x0B,
        Mifare_DF4KEV2 = 0x0C,
        Mifare_DF8KEV2 = 0x0D,
        Mifare_DFEV2 = 0x0E,
        Mifare_PlusS2K = 0x0F,
        Mifare_PlusS2KUID7 = 0x10,
        Mifare_PlusS4K = 0x11,
        Mifare_PlusS4KUID7 = 0x12,
        Mifare_PlusX2K = 0x13,
        Mifare_PlusX2KUID7 = 0x14,
        Mifare_PlusX4K = 0x15,
        Mifare_PlusX4KUID7 = 0x16,
        Mifare_P70_1K_L3 = 0x17,
        Mifare_P70_2K_L3 = 0x19,
        Mifare_UL = 0x1A,
        Mifare_UL_EV1 = 0x1B,
        Mifare_SmartMX_1K = 0x1C,
        Mifare_SmartMX_4K = 0x1D,
        LEGIC_Prime_4bit = 0x1E,
        LEGIC_Prime_8bit = 0x1F,
        LEGIC_Advant = 0x20,
        LEGIC_Advant_128Byte = 0x21,
        LEGIC_Advant_256Byte = 0x22,
        LEGIC_Advant_4K = 0x23,
        LEGIC_Advant_4K_A0A1 = 0x24,
        TIRIS_TagID_96Bit = 0x25,
        ICode_1 = 0x26,
        LF_TempSens_1768Bit = 0x27,
        my_d = 0x28,
        iClass_PicoPassMode_16K = 0xA8,
        iClass_iClassMode_16K = 0xA9,
        iClass_16K = 0xAA,
        iClass_6K = 0xAD,
        iClass_2K = 0xAE,
        LEGIC_Prime_4bit_Old = 0xB1,
        LEGIC_Prime_8bit_Old = 0xB3,
        LEGIC_MIM_256 = 0xB4,
        LEGIC_MIM_1024 = 0xB5,
        CEPAS = 0xB8
    }
}
