/*
 * Reply to the BLE scan-list read: a status byte followed by entries with no count field, so
 * FillFromByteData keeps reading BleScanlistEntry objects until the reader is exhausted.
 */
using System.Collections.Generic;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;
namespace SOLTEDOR.Dialogs.Mifare
{
    public class BleScanlistReadResponse : SoltedorDialog
    {
        public IList<BleScanlistEntry> Entries { get; set; } = new List<BleScanlistEntry>();

        public BleScanlistReadResponse() :
            base(BleScanlistReadRequest.DialogCommand,
                SoltedorDialogAccessRightFlags.Desktop | SoltedorDialogAccessRightFlags.Terminal | SoltedorDialogAccessRightFlags.PortableReader_3)
        {
        }

        private BleScanlistReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
         : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);

            // Entries are appended to the existing list, so parsing twice into one instance keeps
            // the earlier entries.
            while (!reader.IsAtEnd())
            {
                var entry = new BleScanlistEntry();
                reader.ReadObject(entry);
                Entries.Add(entry);
            }
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Writes the status byte and then each entry back to back, with no count, matching the
            // read side.
            WriteStatusByte(writer);

            foreach (var entry in Entries)
                writer.Write(entry);
        }
    }
}
