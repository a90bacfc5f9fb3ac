/*
 * Serializes one weekly schedule record as a SystemID byte followed by ten daily schedule id
 * bytes, eleven bytes in all, and renders it as a zero-padded text line.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System.Linq;
using System.Text;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class WeeklyScheduleDataset : SoltedorDataset
	{
		public byte SystemID { get; set; }
		public byte[] DailyScheduleIds { get; set; }

		public override void BuildByteData(SoltedorBinaryWriter writer)
		{
			writer.Write(SystemID);
			writer.Write(DailyScheduleIds);
		}

		public override void FillFromByteData(SoltedorBinaryReader reader)
		{
			SystemID = reader.ReadByte();
			// Always reads ten ids, which gives the eleven-byte record that the read response
			// parses repeatedly.
			DailyScheduleIds = reader.ReadBytes(10);
		}
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			// SystemID 0, 1 and 255 print ten copies of that value and never touch
			// DailyScheduleIds; any other value prints the stored ids.
			if (SystemID == 0x00)
				sb.Append("000  000  000  000  000  000  000  000  000  000");
			else if (SystemID == 0x01)
				sb.Append("001  001  001  001  001  001  001  001  001  001");
			else if (SystemID == 0xFF)
				sb.Append("255  255  255  255  255  255  255  255  255  255");
			else if (SystemID > 0x01)
				for (int i = 0; i < DailyScheduleIds.Length; i++)
				{
					string id = DailyScheduleIds[i].ToString();
					// Left-pads with zeros to three digits, so 7 becomes "007".
					while (id.Length < 3)
						id = "0" + id;
					sb.Append(id);
					sb.Append("  ");
				}
			string systemID = SystemID.ToString();
			while (systemID.Length < 3)
				systemID = "0" + systemID;
			return string.Format("# Week Schedule [{0}] {1}", systemID, sb);
		}


	}
}
