/*
 * Reads and writes the 0xB1 reply: it reuses the request's command byte, and its payload is a
 * status byte, then the battery dataset, kept in that order both ways.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reply to <see cref="BatteryInfoResetRequest"/>: a status byte, then the 22-byte battery record.
    /// </summary>
    public class BatteryInfoResetResponse : SoltedorDialog
    {
        public BatteryInfoResetDataset Data { get; set; }

        public BatteryInfoResetResponse()
            : base(BatteryInfoResetRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
            Data = new BatteryInfoResetDataset();
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Status first: reading the dataset before it would shift each field by one byte.
            ReadStatusByte(reader);
            Data.FillFromByteData(reader);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(Data);
        }
    }
}
