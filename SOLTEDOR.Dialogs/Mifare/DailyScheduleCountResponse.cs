using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="DailyScheduleCountRequest"/> dialog: status byte and count.
    /// </summary>
    public class DailyScheduleCountResponse : SoltedorStatusCountResponse
    {
        public DailyScheduleCountResponse()
            : base(DailyScheduleCountRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
        }
    }
}
