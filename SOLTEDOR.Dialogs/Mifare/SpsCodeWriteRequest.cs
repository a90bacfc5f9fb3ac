/*
 * Carries one chunk of SPS code under command 0xFA: the total code length, a four-byte CRC32, the
 * chunk's offset and length, then the chunk bytes. The header is 2 + 4 + 2 + 1 = 9 bytes.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpsCodeWriteRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xFA;

        public ushort SPSCodeLen { get; set; }
        /// <summary>
        /// Written as the array stands, while FillFromByteData always reads four bytes back.
        /// </summary>
        public byte[] CRC32 { get; set; }
        public ushort Offset { get; set; }
        /// <summary>
        /// A single byte, so one chunk can announce at most 255 data bytes.
        /// </summary>
        public byte Length { get; set; }
        public byte[] Data { get; set; }

        public SpsCodeWriteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
            this.SPSCodeLen = 0;
            this.CRC32 = new byte[4];
            this.Offset = 0;
            this.Length = 0;
            this.Data = new byte[0];
        }

        private SpsCodeWriteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        /// <summary>
        /// For example, Offset 128, Length 3 and three data bytes give 9 + 3 = 12 payload bytes.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(SPSCodeLen);
            writer.Write(CRC32);
            writer.Write(Offset);
            writer.Write(Length);
            // Writes every element of Data whatever Length says. Because FillFromByteData reads
            // exactly Length bytes, the two values must match for a round trip.
            for (int i = 0; i < Data.Length; i++)
			{
                writer.Write(Data[i]);
			}
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SPSCodeLen = reader.ReadUInt16();
            CRC32 = reader.ReadBytes(4);
            Offset = reader.ReadUInt16();
            Length = reader.ReadByte();
            Data = reader.ReadBytes(Length);
        }
    }
}
