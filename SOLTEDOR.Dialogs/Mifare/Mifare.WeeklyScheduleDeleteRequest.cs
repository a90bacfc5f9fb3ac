/*
 * Sends the weekly schedule delete command 0x8D with the base request's count and offset, allowed
 * for backdoor host, backdoor key drive and managing PC rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklyScheduleDeleteRequest:SoltedorCountOffsetRequest
	{
		public WeeklyScheduleDeleteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BackdoorHost | SoltedorDialogAccessRightFlags.BackdoorKeyDrive | SoltedorDialogAccessRightFlags.PcWithManage) { }
		private WeeklyScheduleDeleteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

		public static new byte DialogCommand = 0x8D;
	}
}
