/*
 * Parses the reply to command 0xE4: a status byte, a content-type byte, then a layout chosen by
 * that type. For terminal groups it reads eight TerminalGroupDataset records into Elemente and 67
 * spare bytes. For the tag-timeout type it reads two 16-bit timeouts and 95 spare bytes. Both
 * layouts span 99 bytes after the type byte (8×4+67 and 2+2+95).
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Response dialog to request parameters of a terminal.
    /// </summary>
    public class TerminalDataReadResponse : SoltedorMultiElementReadResponse<TerminalGroupDataset>
    {
        /// <summary>
        /// The 4 and 4 go to the base class as header and record lengths; the overriding
        /// FillFromByteData does not use them and reads a fixed eight records.
        /// </summary>
        public TerminalDataReadResponse() : base(TerminalDataReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None, 4, 4)
        {
        }

        private TerminalDataReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge) : base(command, accessRights, headerLaenge, datensatzLaenge)
        {
        }

        public TerminalDataWriteContentTyp ContentType { get; set; }

        public byte[] FutureUse { get; set; }

        public UInt16 ReportTagTimeout { get; set; }

        public UInt16 WriteTagTimeout { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            ContentType = (TerminalDataWriteContentTyp)reader.ReadByte();
            // A content type that matches neither case reads only the status and type bytes, and
            // the other properties keep their previous values.
            switch (ContentType)
            {
                case TerminalDataWriteContentTyp.TerminalGroups:
                    // Exactly eight records are read, each one type byte plus a 3-byte interval,
                    // so eight records take 32 bytes.
                    for (int i = 1; i <= 8; i++)
                    {
                        var data = new TerminalGroupDataset();
                        data.FillFromByteData(reader);
                        Elemente.Add(data);
                    }
                    FutureUse = reader.ReadBytes(67);
                    break;

                case TerminalDataWriteContentTyp.TimeoutTagReport:

                    ReportTagTimeout = reader.ReadUInt16();
                    WriteTagTimeout = reader.ReadUInt16();
                    FutureUse = reader.ReadBytes(95);

                    break;
            }
        }
    }
}
