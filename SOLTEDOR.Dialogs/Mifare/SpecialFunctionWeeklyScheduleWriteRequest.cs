/*
 * Sends a SpecialFunctionWeeklySchedulesDataset as the entire payload of command 0xA1, with no
 * status byte. It is allowed for user status and for any or a specific packet server source.
 * FillFromByteData parses the same layout back.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionWeeklyScheduleWriteRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xA1;

        public SpecialFunctionWeeklySchedulesDataset Daten { get; set; }

        public SpecialFunctionWeeklyScheduleWriteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceSpecificPaketserver)
        {
            // Supplies the dataset defaults: every single-byte field 0 except DeviceWeeklySchedule
            // 255, plus a zeroed four-byte LowerLevelWeeklySchedule.
            Daten = new SpecialFunctionWeeklySchedulesDataset();
        }

        private SpecialFunctionWeeklyScheduleWriteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Daten.BuildByteData(writer);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Daten.FillFromByteData(reader);
        }
    }
}
