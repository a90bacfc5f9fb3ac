namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Die Kommandobytes der Dialoge; nur für Namen in Protokollen (Enum.GetName). Namen nicht bekannt.
    /// </summary>
    public enum DialogKommando : byte
    {
    }
}
