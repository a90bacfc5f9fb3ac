/*
 * Parses the reply to command 0xE0 as a status byte followed by raw template bytes that run to the
 * end of the payload, with no length field. BuildByteData writes the same layout back.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System.Collections.Generic;
using System.Linq;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Response dialog for tag template read and write request.
    /// </summary>
    public class TagTemplateReadWriteResponse : SoltedorDialog
    {
        public TagTemplateReadWriteResponse() : base(TagTemplateReadWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }

        private TagTemplateReadWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        /// <summary>
        /// Bytes are appended to this list, so parsing twice into one instance combines both
        /// payloads.
        /// </summary>
        public List<byte> ConfigData { get; set; } = new List<byte>();

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // Bytes are read one at a time until the reader is exhausted; a status-only payload
            // leaves ConfigData empty.
            while (!reader.IsAtEnd())
            {
                ConfigData.Add(reader.ReadByte());
            }
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(ConfigData.ToArray());
        }
    }
}
