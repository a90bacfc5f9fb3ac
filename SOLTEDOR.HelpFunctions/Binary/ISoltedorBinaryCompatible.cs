namespace SOLTEDOR.HelpFunctions.Tools.Binary
{
    /// <summary>
    /// Ein Objekt, das sich mit SoltedorBinaryWriter schreiben und mit SoltedorBinaryReader lesen lässt.
    /// </summary>
    public interface ISoltedorBinaryCompatible
    {
        void BuildByteData(SoltedorBinaryWriter writer);
        void FillFromByteData(SoltedorBinaryReader reader);
    }
}
