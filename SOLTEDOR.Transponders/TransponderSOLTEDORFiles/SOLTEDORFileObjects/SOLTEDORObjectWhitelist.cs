/*
 * Whitelist entry with the same layout as the blacklist entry: one type byte, then a 7-byte UID.
 * FillFromByteData overwrites both fields of the existing instance.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectWhitelist : Transponder
    {
        public SOLTEDORObjectWhitelist(byte TypeIdentifier, byte[] UID) : base(TypeIdentifier, UID)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)TypeIdentifier);
            writer.Write(UID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TypeIdentifier = (TransponderTypeIdentifier)reader.ReadByte();
            UID = reader.ReadBytes(7);
        }
    }
}
