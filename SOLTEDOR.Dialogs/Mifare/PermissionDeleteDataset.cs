/*
 * Names one permission to delete by its transponder type byte and 7-byte UID, 8 bytes written and
 * read in the same order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionDeleteDataset: SoltedorDataset
    {
        public byte TransponderTyp
        {
            get;
            set;
        }
        public byte[] TransponderUID
        {
            get;
            set;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            // TransponderUID has no default here and must be set before writing; reading always
            // takes exactly 7 bytes.
            writer.Write(TransponderUID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TransponderTyp = reader.ReadByte();
            TransponderUID = reader.ReadBytes(7);
        }
    }
}
