/*
 * Reply to the weekly schedule delete command, reusing the request's command byte and carrying a
 * status and count, with no access rights required.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklyScheduleDeleteResponse:SoltedorStatusCountResponse
	{
		public WeeklyScheduleDeleteResponse() : base(WeeklyScheduleDeleteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
		private WeeklyScheduleDeleteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
	}
}
