namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Art des Löschens im RoutingDeleteRequest (1 Byte). Der Wert ist nicht bekannt.
    /// </summary>
    public enum RoutingDeleteArt : byte
    {
        AlleEintraege = 0x00
    }
}
