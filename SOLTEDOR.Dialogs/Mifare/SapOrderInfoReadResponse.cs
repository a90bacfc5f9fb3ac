/*
 * Parses the order-information answer for command byte 0xDE. After a status byte come
 * CustomerNumber, OrderNumber and OemId as signed 32-bit values, then two unsigned 32-bit times,
 * then a 2-byte and a 10-byte country field: 32 bytes after the status.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SapOrderInfoReadResponse : SoltedorDialog
    {
        public SapOrderInfoReadResponse()
            : base(0xDE, SoltedorDialogAccessRightFlags.NoRights)
        {
        }

        public int CustomerNumber { get; set; }
        public int OrderNumber { get; set; }
        public int OemId { get; set; }
        public uint CreationTime { get; set; }
        public uint TestTime { get; set; }
        /// <summary>
        /// Both country fields stay raw bytes; no text decoding is done here.
        /// </summary>
        public byte[] CountryIso { get; set; }
        public byte[] CountryLong { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            CustomerNumber = reader.ReadInt32();
            OrderNumber = reader.ReadInt32();
            OemId = reader.ReadInt32();
            CreationTime = reader.ReadUInt32();
            TestTime = reader.ReadUInt32();
            CountryIso = reader.ReadBytes(2);
            CountryLong = reader.ReadBytes(10);
        }
    }
}
