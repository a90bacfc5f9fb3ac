using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reply to <see cref="DateTimeReadRequest"/>: a status byte, then the clock as seconds since 1970 in
    /// 4 bytes, little-endian, as sollebex writes the clock (0x83).
    /// </summary>
    public class DateTimeReadResponse : SoltedorDialog
    {
        public long RTC_Value { get; set; }

        public DateTimeReadResponse()
            : base(DateTimeReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            RTC_Value = reader.ReadUInt32();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write((uint)RTC_Value);
        }
    }
}
