/*
 * Parses the reply to SpecialFunctionWeeklyScheduleReadRequest. A status byte comes first, then a
 * SpecialFunctionWeeklySchedulesDataset made of eight single bytes and a four-byte array.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionWeeklyScheduleReadResponse : SoltedorDialog
    {
        public SpecialFunctionWeeklySchedulesDataset Data { get; set; }

        public SpecialFunctionWeeklyScheduleReadResponse()
            : base(SpecialFunctionWeeklyScheduleReadRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
            // Created up front, because FillFromByteData fills it directly without allocating one.
            Data = new SpecialFunctionWeeklySchedulesDataset();
        }

        private SpecialFunctionWeeklyScheduleReadResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Status byte first, then 8 + 4 = 12 dataset bytes.
            base.ReadStatusByte(reader);
            Data.FillFromByteData(reader);
        }
    }
}
