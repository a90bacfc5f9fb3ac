namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Verbindungszustand eines Endgeräts am Funknetzmodul (1 Byte im langen Alive). Werte nicht bekannt.
    /// </summary>
    public enum RfnmEndDeviceConnectionState : byte
    {
    }
}
