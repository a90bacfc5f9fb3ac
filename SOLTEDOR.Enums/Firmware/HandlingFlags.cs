namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Behandlungsbyte des Alive-Requests. Die Bitwerte sind nicht bekannt und hier nur verschieden vergeben.
    /// </summary>
    [System.Flags]
    public enum HandlingFlags : byte
    {
        None = 0x00,
        DEACTIVATE_SLEEP_MODE = 0x01,
        RESPONSE_EXPECTED = 0x02,
        AnsGeraeteAdr = 0x04
    }
}
