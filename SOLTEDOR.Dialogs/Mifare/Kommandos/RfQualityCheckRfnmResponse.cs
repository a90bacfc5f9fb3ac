/*
 * Reply to the RF quality check, sharing command code 198. FillFromByteData reads a status byte, a
 * 32-bit quality value, one-byte transmit and receive levels, and then two 32-bit transmit and
 * receive values.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class RfQualityCheckRfnmResponse : SoltedorDialog
    {
        public static byte DialogCommand = 198;

        public RfQualtiyValue QualityValue { get; set; }

        public byte TxLevel { get; set; }

        public byte RxLevel { get; set; }

        public int TxValue { get; set; }

        public int RxValue { get; set; }

        public RfQualityCheckRfnmResponse()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)767)
        {
        }

        private RfQualityCheckRfnmResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // BuildByteData writes the same fields without a leading status byte.
            writer.Write((uint)QualityValue);
            writer.Write(TxLevel);
            writer.Write(RxLevel);
            writer.Write(TxValue);
            writer.Write(RxValue);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            QualityValue = (RfQualtiyValue)reader.ReadUInt32();

            TxLevel = reader.ReadByte();
            RxLevel = reader.ReadByte();
            // The unsigned reads are cast to int, so in an unchecked context 0xFFFFFFFF becomes
            // -1.
            TxValue = (int)reader.ReadUInt32();
            RxValue = (int)reader.ReadUInt32();
        }
    }
}
