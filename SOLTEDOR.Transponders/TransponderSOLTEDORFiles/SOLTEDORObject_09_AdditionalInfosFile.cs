/*
 * Both overrides are empty, so building writes no bytes and filling consumes none from the stream.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDORObject_09_AdditionalInfosFile : SoltedorBinaryBase
    {
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
        }
    }
}
