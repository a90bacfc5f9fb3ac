namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Gerätetyp aus den Fertigungsdaten (zwei Hex-Ziffern). Die Werte sind nicht bekannt; hier die beiden Typen,
    /// die in der Körpernummer keinen Typ-Suffix bekommen (82, 83).
    /// </summary>
    public enum SoltedorGeraeteTyp
    {
        Zentrale = 0x52,
        ZentraleRfnm = 0x53
    }
}
