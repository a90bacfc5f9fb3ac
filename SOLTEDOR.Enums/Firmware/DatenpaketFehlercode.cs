namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Ergebnis einer Übertragung (SoltedorResponse), nicht auf der Leitung. 0 (der Standardwert) ist Erfolg;
    /// ein Timeout ergibt einen leeren Dialog statt einer Ausnahme, ebenso eine Sendung ohne erwartete Antwort.
    /// Die Fehlerwerte sind nicht bekannt und hier fortlaufend vergeben.
    /// </summary>
    public enum DatenpaketFehlercode
    {
        OK = 0,
        Ok = 0,

        ERROR_TIMEOUT = 1,
        Timeout = 1,
        RequiresResponseButNoResponseRequested = 1,

        IO_GERAET_ANWESEND = 2,
        IO_SENDFEHLER = 3
    }
}
