namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Inhalt eines gefundenen Transponders (1 Byte): 0x00 nichts gefunden, 0xA0 klassisches Mifare, 0xA1
    /// SOLTEDOR-Kopf im GCA, 0xA2 GCA ohne Kopf.
    /// </summary>
    public enum TagContents : byte
    {
    }
}
