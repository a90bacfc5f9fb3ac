namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Statusbyte einer Antwort. 0 ist Erfolg (unter mehreren Namen); NotAnswered ist der Startwert eines
    /// Dialogs, bevor eine Antwort gelesen wurde (Wert nicht bekannt, hier 0xFF).
    /// </summary>
    public enum StatusCode : byte
    {
        OK = 0x00,
        NoError = 0x00,
        NO_ERROR = 0x00,
        NACHRICHTEN_NO_ERROR = 0x00,
        Success = 0x00,

        NotAnswered = 0xFF
    }
}
