/*
 * Write-side SPS header whose subclass-specific field is the single byte WriteSpsHeader, placed
 * right after the activation byte.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dataset for SPS header writing.
    /// </summary>
    public class SpsHeaderWriteDataset : SpsHeaderDataset
    {
        public SpsHeaderWriteDataset()
        {
            // WriteSpsHeader defaults to 1, so a new dataset carries that value unless the caller
            // changes it.
            WriteSpsHeader = 1;
        }

        public byte WriteSpsHeader { get; set; }

        public override void BuildSpecialByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(WriteSpsHeader);
        }

        public override void FillFromSpecialByteData(SoltedorBinaryReader reader)
        {
            WriteSpsHeader = reader.ReadByte();
        }
    }
}
