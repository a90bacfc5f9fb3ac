/*
 * Read-side SPS header whose subclass-specific field is a 16-bit code length. The base class hooks
 * write and read it between the activation byte and the default values.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dataset for SPS header read response.
    /// </summary>
    public class SpsHeaderReadDataset : SpsHeaderDataset
    {
        public SpsHeaderReadDataset()
        {
            SpsCodeLen = 0;
        }

        public ushort SpsCodeLen { get; set; }

        public override void BuildSpecialByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(SpsCodeLen);
        }

        public override void FillFromSpecialByteData(SoltedorBinaryReader reader)
        {
            SpsCodeLen = reader.ReadUInt16();
        }
    }
}
