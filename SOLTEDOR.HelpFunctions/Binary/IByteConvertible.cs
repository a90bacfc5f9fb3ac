namespace SOLTEDOR.HelpFunctions.Tools.Binary
{
    /// <summary>
    /// Ein Objekt, das sich in ein Byte-Array schreiben und daraus füllen lässt.
    /// </summary>
    public interface IByteConvertible
    {
        byte[] BuildByteData();
        void FillFromByteData(byte[] bytes);
    }
}
