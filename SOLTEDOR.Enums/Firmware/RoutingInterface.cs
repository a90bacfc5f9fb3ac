namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Schnittstelle eines Routingeintrags (1 Byte vor den 6 Schnittstellendaten). RF ist 0: ein neuer
    /// Routingeintrag hat Schnittstelle 0 mit RF-Daten 01 00 FF FF 00 00, wie sie auch die Verschlüsselung über
    /// sollebex für Schnittstelle 0 setzt; dort ist Schnittstelle 1 die des Gateways, hier Ethernet.
    /// </summary>
    public enum RoutingInterface : byte
    {
        RF = 0x00,
        Ethernet = 0x01
    }
}
