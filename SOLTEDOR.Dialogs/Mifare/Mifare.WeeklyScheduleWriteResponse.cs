/*
 * Reply to the weekly schedule write command, matched by reusing the request's command byte 0x8B
 * and requiring no access rights.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklyScheduleWriteResponse : SoltedorMultiElementWriteResponse
	{
		public WeeklyScheduleWriteResponse() : base(WeeklyScheduleWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
		private WeeklyScheduleWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
	}
}
