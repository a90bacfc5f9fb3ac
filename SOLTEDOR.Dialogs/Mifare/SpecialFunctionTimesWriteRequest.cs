/*
 * Sends a SpecialFunctionTimesDataset as the whole payload of command 0xAD. The write uses a
 * different command from the read (0xAE), so the two must not be confused. Besides user status and
 * both packet server sources, it also accepts MaxStatusService.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionTimesWriteRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xAD;

        public SpecialFunctionTimesDataset Dataset { get; set; }

        public SpecialFunctionTimesWriteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceSpecificPaketserver
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusService)
        {
            // A fresh request carries the dataset defaults, for example ExtraCriteriumInputDelay
            // 10 and ZutrittswiederholsperreInterval 4, until the caller changes them.
            Dataset = new SpecialFunctionTimesDataset();
        }

        private SpecialFunctionTimesWriteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        /// <summary>
        /// Writes five ushorts and then two bytes, giving 12 payload bytes.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Dataset.BuildByteData(writer);
        }

        /// <summary>
        /// Expects the bare dataset with no status byte in front.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Dataset.FillFromByteData(reader);
        }
    }
}
