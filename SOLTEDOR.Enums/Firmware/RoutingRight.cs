namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Rechte eines Routingeintrags (1 Byte). Der Wert ist nicht bekannt.
    /// </summary>
    public enum RoutingRight : byte
    {
        NoRights = 0x00
    }
}
