/*
 * Encodes one vacation record: a number byte, then start and end times written and read by the
 * minute-based date helpers with arguments 3 and 5, then a level byte.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VacationDataset : SoltedorDataset
    {
        public byte Nummer { get; set; }
        public DateTime Beginn { get; set; }
        public DateTime Ende { get; set; }
        public byte Level { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Nummer);
            // Only the start time passes the extra true argument; the end time relies on that
            // parameter's default in WriteDateTimeInMinutes.
            writer.WriteDateTimeInMinutes(Beginn, 3, 5, true);
            writer.WriteDateTimeInMinutes(Ende, 3, 5);
            writer.Write(Level);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Nummer = reader.ReadByte();
            Beginn = reader.ReadDateTimeInMinutes(3, 5);
            Ende = reader.ReadDateTimeInMinutes(3, 5);
            Level = reader.ReadByte();
        }
    }
}
