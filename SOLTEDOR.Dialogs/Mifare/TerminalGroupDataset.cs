/*
 * Encodes one four-byte terminal group record: the group type as a byte, then ExtensionInterval
 * packed into three bytes by WriteIntAsBytes and unpacked by ReadBytesAsInteger. Three bytes hold
 * 24 bits, so intervals must fit in that range.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class TerminalGroupDataset : SoltedorDataset
    {
        public TerminalGroupType ExtensionType { get; set;}
        public Int32 ExtensionInterval { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)ExtensionType);
            writer.WriteIntAsBytes(ExtensionInterval, 3);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ExtensionType = (TerminalGroupType)reader.ReadByte();
            ExtensionInterval = reader.ReadBytesAsInteger(3);
        }
    }
}
