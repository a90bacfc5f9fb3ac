/*
 * Builds the payload for command 0xE3: a content-type byte, then either every TerminalGroupDataset
 * in Elemente or two 16-bit timeouts, then zero padding from FillWithZeroToLength(100). The base
 * class receives a maximum of eight elements, matching the eight records TerminalDataReadResponse
 * reads back.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dialog to write setting to terminal.
    /// </summary>
    public class TerminalDataWriteRequest : SoltedorMultiElementWriteRequest<TerminalGroupDataset>
    {
        public TerminalDataWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable
                         | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel
                         | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel, 8)
        {
            ContentType = TerminalDataWriteContentTyp.TerminalGroups;
        }

        private TerminalDataWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente) : base(command, accessRights, maxElemente)
        {
        }

        public static byte DialogCommand = 0xE3;

        public TerminalDataWriteContentTyp ContentType { get; set; }
        /// <summary>
        /// The two timeouts are sent only when ContentType is TimeoutTagReport and are ignored for
        /// terminal groups.
        /// </summary>
        public ushort ReportTagTimeoutInMs { get; set; }

        public ushort WriteTagTimeoutInMs { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)ContentType);
            // A content type that matches neither case writes only the type byte before the
            // padding.
            switch (ContentType)
            {
                case TerminalDataWriteContentTyp.TerminalGroups:
                    // Every element present is written; with fewer than eight records, the zero
                    // padding fills the rest.
                    foreach (var data in this.Elemente)
                    {
                        data.BuildByteData(writer);
                    }
                    break;

                case TerminalDataWriteContentTyp.TimeoutTagReport:
                    writer.Write(ReportTagTimeoutInMs);
                    writer.Write(WriteTagTimeoutInMs);
                    break;
            }
            // Fill with zero to length.
            writer.FillWithZeroToLength(100);
        }
    }
}
