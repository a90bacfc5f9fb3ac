/*
 * Blacklist entry serialized as one type byte followed by a 7-byte UID, read back in the same
 * order into this same instance.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectBlacklist : Transponder
    {
        public SOLTEDORObjectBlacklist(byte TypeIdentifier, byte[] UID) : base(TypeIdentifier, UID)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)this.TypeIdentifier);
            writer.Write(this.UID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TypeIdentifier = (TransponderTypeIdentifier)reader.ReadByte();
            // The UID is read as exactly 7 bytes, whatever length the constructor was given.
            UID = reader.ReadBytes(7);
        }
    }
}
