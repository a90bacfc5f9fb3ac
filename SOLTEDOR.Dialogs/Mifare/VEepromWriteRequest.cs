/*
 * Builds the payload for command 0x28: two unsigned 32-bit identifiers, a signed length, then the
 * data bytes.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VEepromWriteRequest : CommandOnlySOLTEDORDialog
    {
        public VEepromWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable) { }
        private VEepromWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
        public static byte DialogCommand = 0x28;

        public UInt32 VEepromNumber { get; set; }
        public UInt32 LabelNumber { get; set; }
        public int Length { get; set; }
        public byte[] Data { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(VEepromNumber);
            writer.Write(LabelNumber);
            // Length is written as set rather than taken from Data, so the caller keeps it equal
            // to Data.Length.
            writer.Write(Length);
            writer.Write(Data);
        }
    }
}
