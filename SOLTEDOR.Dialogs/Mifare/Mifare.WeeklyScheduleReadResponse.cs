/*
 * Parses the reply to the weekly schedules read command: a status byte, a count byte, then
 * eleven-byte WeeklyScheduleDataset records until the payload ends.
 */
using System.Linq;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklySchedulesReadResponse : SoltedorMultiElementReadResponse<WeeklyScheduleDataset>
	{

		public WeeklySchedulesReadResponse() : base(WeeklySchedulesReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None, 2, 11) { }
		private WeeklySchedulesReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge) : base(command, accessRights, headerLaenge, datensatzLaenge) { }

		/// <summary>
		/// Fill from payload of data
		/// </summary>
		/// <param name="reader"></param>
		public override void FillFromByteData(SoltedorBinaryReader reader)
		{
			ReadStatusByte(reader);
			Count = reader.ReadByte();
			// The loop stops at the end of the payload, not at Count, so the bytes present decide
			// the element count; each pass consumes one record.
			while (!reader.IsAtEnd())
			{
				WeeklyScheduleDataset dataElement = new WeeklyScheduleDataset();
				dataElement.FillFromByteData(reader);
				Elemente.Add(dataElement);
			}
		}

		public byte Count { get; set; }
	}
}
