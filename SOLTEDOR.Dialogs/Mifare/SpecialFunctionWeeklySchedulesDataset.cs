/*
 * Holds the weekly schedule settings for the special functions as eight single bytes plus a
 * four-byte array. BuildByteData writes them in declaration order and FillFromByteData reads them
 * in the same order. The dataset is the payload of both the weekly schedule write request and the
 * read response, so its layout serves both directions.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionWeeklySchedulesDataset : SoltedorDataset
    {
        /// <summary>
        /// Each of the eight single-byte properties occupies exactly one byte on the wire, in the
        /// order they are declared.
        /// </summary>
        public Byte PermanentlyOpen { get; set; }
        public Byte PermanentlyClose { get; set; }
        public Byte ExtraCriterium { get; set; }
        public Byte FourEyesPrinciple { get; set; }
        public Byte AntiPassBack { get; set; }
        public Byte TemporaryRelease { get; set; }
        public Byte FlipFlop { get; set; }
        public Byte DeviceWeeklySchedule { get; set; }
        /// <summary>
        /// Written after the eight single bytes. FillFromByteData always reads exactly four bytes
        /// for it.
        /// </summary>
        public Byte[] LowerLevelWeeklySchedule { get; set; }

        public SpecialFunctionWeeklySchedulesDataset()
        {
            PermanentlyOpen = 0;
            PermanentlyClose = 0;
            ExtraCriterium = 0;
            FourEyesPrinciple = 0;
            AntiPassBack = 0;
            TemporaryRelease = 0;
            FlipFlop = 0;
            // The only single-byte field whose default is not 0, so a fresh dataset sends 255
            // here.
            DeviceWeeklySchedule = 255;
            LowerLevelWeeklySchedule = new Byte[4];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(PermanentlyOpen);
            writer.Write(PermanentlyClose);
            writer.Write(ExtraCriterium);
            writer.Write(FourEyesPrinciple);
            writer.Write(AntiPassBack);
            writer.Write(TemporaryRelease);
            writer.Write(FlipFlop);
            writer.Write(DeviceWeeklySchedule);
            // Writes the array as it stands. The constructor gives it four entries, which matches
            // the four bytes FillFromByteData reads, so the two methods agree only while the array
            // keeps that length.
            writer.Write(LowerLevelWeeklySchedule);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            PermanentlyOpen = reader.ReadByte();
            PermanentlyClose = reader.ReadByte();
            ExtraCriterium = reader.ReadByte();
            FourEyesPrinciple = reader.ReadByte();
            AntiPassBack = reader.ReadByte();
            TemporaryRelease = reader.ReadByte();
            FlipFlop = reader.ReadByte();
            DeviceWeeklySchedule = reader.ReadByte();
            // Replaces the array with the four bytes just read, instead of filling the old one.
            LowerLevelWeeklySchedule = reader.ReadBytes(4);
        }
    }
}
