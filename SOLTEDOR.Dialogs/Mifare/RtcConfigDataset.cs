/*
 * Holds the real-time clock configuration: two offsets in seconds and six summer-time switch
 * values for three years. All eight are signed 32-bit integers, 32 bytes read and written in the
 * same order. FillFromString parses the same layout from a hex string by reusing
 * RtcConfigReadResponse.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RtcConfigDataset : SoltedorDataset
    {
        /// <summary>
        /// Offset in Sekunden
        /// </summary>
        public int LocalOffsetGmt { get; set; }
        /// <summary>
        /// Offset in Sekunden
        /// </summary>
        public int SummerTimeOffsetGmt { get; set; }

        /// <summary>
        /// (Min, Hour, DayInMonth, Month) regelt die die Sommerzeit Umstellungen
        /// </summary>
        public int SummerTimeStart1stYear { get; set; }
        public int SummerTimeEnd1stYear { get; set; }
        public int SummerTimeStart2ndYear { get; set; }
        public int SummerTimeEnd2ndYear { get; set; }
        public int SummerTimeStart3rdYear { get; set; }
        public int SummerTimeEnd3rdYear { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Signed 32-bit reads, so negative offsets come back as they were written.
            LocalOffsetGmt = reader.ReadInt32();
            SummerTimeOffsetGmt = reader.ReadInt32();
            SummerTimeStart1stYear = reader.ReadInt32();
            SummerTimeEnd1stYear = reader.ReadInt32();
            SummerTimeStart2ndYear = reader.ReadInt32();
            SummerTimeEnd2ndYear = reader.ReadInt32();
            SummerTimeStart3rdYear = reader.ReadInt32();
            SummerTimeEnd3rdYear = reader.ReadInt32();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(LocalOffsetGmt);
            writer.Write(SummerTimeOffsetGmt);
            writer.Write(SummerTimeStart1stYear);
            writer.Write(SummerTimeEnd1stYear);
            writer.Write(SummerTimeStart2ndYear);
            writer.Write(SummerTimeEnd2ndYear);
            writer.Write(SummerTimeStart3rdYear);
            writer.Write(SummerTimeEnd3rdYear);
        }

        public void FillFromString(string data)
        {
            // Prefixing "00" adds a leading byte that RtcConfigReadResponse consumes as its status
            // byte, so the dataset starts right after it; a 64-character hex string becomes 33
            // bytes.
            byte[] arr = TypConvertierungen.HexStringToByteArray(string.Format("00{0}", data));

            var obj = new RtcConfigReadResponse();
            // The parsed values land in obj.Data and are copied over one by one, because this
            // instance is not filled by the parse.
            obj.FillFromByteData(arr);

            LocalOffsetGmt = obj.Data.LocalOffsetGmt;
            SummerTimeOffsetGmt = obj.Data.SummerTimeOffsetGmt;
            SummerTimeStart1stYear = obj.Data.SummerTimeStart1stYear;
            SummerTimeEnd1stYear = obj.Data.SummerTimeEnd1stYear;
            SummerTimeStart2ndYear = obj.Data.SummerTimeStart2ndYear;
            SummerTimeEnd2ndYear = obj.Data.SummerTimeEnd2ndYear;
            SummerTimeStart3rdYear = obj.Data.SummerTimeStart3rdYear;
            SummerTimeEnd3rdYear = obj.Data.SummerTimeEnd3rdYear;
        }
    }
}
