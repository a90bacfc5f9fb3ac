/*
 * Carries a read or write of tag template data for command 0xE0: a boolean direction flag, a
 * 16-bit length, a 16-bit offset and then the data bytes. ConfigData starts empty, so a read
 * request sends only these header fields.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dialog that is used for reading and writing the tag templates of a device.
    /// </summary>
    public class TagTemplateReadWriteRequest : SoltedorDialog
    {
        public TagTemplateReadWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable
                            | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel
                            | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        {
        }

        private TagTemplateReadWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
        }

        public static byte DialogCommand = 0xE0;

        public bool Write { get; set; }

        public ushort Length { get; set; }

        public ushort Offset { get; set; }

        /// <summary>
        /// ConfigData is empty by default, so a read request carries no data bytes after the
        /// offset.
        /// </summary>
        public byte[] ConfigData { get; set; } = new byte[] {};

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Write);
            writer.Write(Length);
            writer.Write(Offset);
            writer.Write(ConfigData);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Write = reader.ReadBoolean();
            Length = reader.ReadUInt16();
            Offset = reader.ReadUInt16();
            // Length alone decides how many bytes are read. BuildByteData writes Length and
            // ConfigData independently, so the caller keeps them equal.
            ConfigData = reader.ReadBytes(Length);
        }
    }
}
