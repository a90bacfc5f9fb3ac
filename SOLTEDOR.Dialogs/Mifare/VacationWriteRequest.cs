/*
 * Multi-element write for command 0x95 holding up to 22 VacationDataset records (MaxVacations);
 * SoltedorMultiElementWriteRequest does the serialization.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to write vacation days to the device.
    /// </summary>
    public class VacationWriteRequest : SoltedorMultiElementWriteRequest<VacationDataset>
    {
        const int MaxVacations = 22;
        public VacationWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel, MaxVacations) { }

        private VacationWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente) : base(command, accessRights, maxElemente) { }

        public static byte DialogCommand = 0x95;
    }
}
