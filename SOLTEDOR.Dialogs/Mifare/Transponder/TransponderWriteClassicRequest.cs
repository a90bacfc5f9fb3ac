/*
 * Classic variant of the transponder write request, with command code 236. Its constructor shrinks
 * ApplicationID to 2 bytes and KeyForMifare to 6 bytes. BuildByteData replaces the base layout: it
 * adds a leading sector number and writes a one-byte BlockOffset in place of the inherited 16-bit
 * Offset, which is not written at all.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    public class TransponderWriteClassicRequest : TransponderWriteRequest
    {
        public static byte DialogCommand = 236;

        public TransponderWriteClassicRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)579)
        {
            ApplicationID = new byte[2];
            KeyForMifare = new byte[6];
        }

        private TransponderWriteClassicRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public byte SektorNr { get; set; }

        public byte BlockOffset { get; set; }

        /// <summary>
        /// Apart from these two changes, the field order matches
        /// TransponderWriteRequest.BuildByteData.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(SektorNr);
            writer.Write(ApplicationID);
            writer.Write(FileNr);
            writer.Write(BlockOffset);
            writer.Write(DataLength);
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write((byte)KeysToUse);
            writer.Write(KeyNrTransponder);
            writer.Write(KeyForMifare);
            writer.Write(KeyForTagData);
            writer.Write(TransponderData);
        }
    }
}
