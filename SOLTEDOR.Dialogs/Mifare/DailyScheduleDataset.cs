using System.Text;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// One daily schedule as sollebex writes it (0x90): the schedule id, then 12 bytes holding 96
    /// quarter-hour flags, the first quarter of each pair of hours in the high bit.
    /// </summary>
    public class DailyScheduleDataset : SoltedorDataset
    {
        public byte SystemID { get; set; }
        public byte[] Intervals { get; set; } = new byte[12];

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SystemID = reader.ReadByte();
            Intervals = reader.ReadBytes(12);
        }

        /// <summary>
        /// One column per hour under the "00:00 01:00 ..." header: four quarter-hours, X for set, - for not.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            for (int quarter = 0; quarter < 96; quarter++)
            {
                sb.Append((Intervals[quarter / 8] & (0x80 >> (quarter % 8))) != 0 ? 'X' : '-');
                if (quarter % 4 == 3)
                    sb.Append("  ");
            }
            return string.Format("# Day Schedule [{0:D3}] {1}", SystemID, sb.ToString().TrimEnd());
        }
    }
}
