/*
 * Sends WeeklyScheduleDataset records with command 0x8B under the same access rights as read and
 * delete, passing the multi-element base a limit of sixteen elements.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklyScheduleWriteRequest : SoltedorMultiElementWriteRequest<WeeklyScheduleDataset>
	{
		public WeeklyScheduleWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage, 16) { }

		private WeeklyScheduleWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente) : base(command, accessRights, maxElemente) { }

		public static new byte DialogCommand = 0x8B;
	}
}
