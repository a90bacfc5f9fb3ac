namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Kommandobyte als Kommando-Code von sollebex (CONSTS_FCTS): unter 0x60 das Zeichen selbst ("U" = 0x55),
    /// sonst ein Zeichen und eine Hex-Ziffer d, mit Byte = Zeichen + 16 * d ("B2" = 0x62, "J6" = 0xAA, "BA" = 0xE2).
    /// </summary>
    public static class CommandByteConverter
    {
        public static string GetCommandString(byte command)
        {
            if (command < 0x60) return ((char)command).ToString();

            int d = 2 * ((command - 0x40) >> 5);
            return (char)(command - 16 * d) + d.ToString("X");
        }
    }
}
