using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Miscellaneous special-function settings. Wire layout: 1 byte, 5 group bytes, four ushort
    /// area IDs, four ushort device IDs, then 3 bytes. That makes 25 bytes in total.
    /// </summary>
    public class SpecialFunctionDivDataset : SoltedorDataset
    {
        /// <summary>
        /// Index der Wochenzeitschaltung auf Wert des globalen Zeitplans setzen, wenn Wochenzeitschaltung nicht verwendet wird. 
        /// </summary>
        public Byte WeeklyScheduleNumber { get; set; }
        /// <summary>
        /// Bitcodiert: Bit0 = TransponderGruppe 1, Bit1 = TransponderGruppe2, .. Bit3 = TransponderGruppe4  
        /// </summary>
        public Byte[] TransponderGroups { get; set; }
        /// <summary>
        /// (nur für Zutrittssteuerung) 
        /// Festlegung der Bereiche, aus denen ein weiterer Nachweis verlangt wird. =0 Übergangsbereich =1 Immer, =2 Bereich 1, =3 
        /// Bereich 2   
        /// </summary>
        public ushort[] AreaIds { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Adresse der Busslaves, deren Leseinheiten zur Erfassung des weiteren Nachweises verwendet werden.. 
        /// </summary>
        public ushort[] DeviceIds { get; set; }
        /// <summary>
        /// (nur für Zutrittssteuerung) 
        /// Bitcodiert: Bit0 = 1 Räumung Tür 1 nicht abstellbar (Serienbusmelder), solange Alarmanlage aktiviert ist. 
        /// Bit1 = 1 Fehler Tür 1 nicht abstellbar (Serienbusmelder), solange Alarmanlage aktiviert ist. 
        /// Bit3 = 1 Fehler Batterie Netzgerät aktualisieren“ – blockiert Zutritt 
        /// </summary>
        public Byte ExtraCriteriumConfig { get; set; }
        /// <summary>
        /// Bitweise codiert. 
        /// 1 Gültigkeitszeiten nicht prüfen 
        /// </summary>
        public Byte TimeValidityCheckDisable { get; set; }
        /// <summary>
        /// 1 Flip-Flop besteht aus zwei Schaltausgängen auf einem Universalbusmelder 
        /// 2 Tor 
        /// </summary>
        public Byte FlipFlopConfig { get; set; }

        public SpecialFunctionDivDataset()
        {
            this.WeeklyScheduleNumber = 0;
            // The array must hold exactly 5 bytes, because it is written as is and read back as 5.
            this.TransponderGroups = new byte[5];
            this.ExtraCriteriumConfig = 0;
            // The writer and reader loop over exactly four entries. The array therefore needs at
            // least four elements.
            this.AreaIds = new ushort[4];
            this.DeviceIds = new ushort[4];
            this.TimeValidityCheckDisable = 0;
            // Default flip-flop mode is 1.
            this.FlipFlopConfig = 1;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(WeeklyScheduleNumber);
            writer.Write(TransponderGroups);
            for (int i = 0; i < 4; i++)
            {
                writer.Write(AreaIds[i]);
            }
            for (int i = 0; i < 4; i++)
            {
                writer.Write(DeviceIds[i]);
            }
            writer.Write(ExtraCriteriumConfig);
            writer.Write(TimeValidityCheckDisable);
            writer.Write(FlipFlopConfig);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            WeeklyScheduleNumber = reader.ReadByte();
            // This replaces the group array. AreaIds and DeviceIds below are instead filled in
            // place, so they must already exist.
            TransponderGroups = reader.ReadBytes(5);
            for (int i = 0; i < 4; i++)
            {
                AreaIds[i] = reader.ReadUInt16();
            }
            for (int i = 0; i < 4; i++)
            {
                DeviceIds[i] = reader.ReadUInt16();
            }
            ExtraCriteriumConfig = reader.ReadByte();
            TimeValidityCheckDisable = reader.ReadByte();
            FlipFlopConfig = reader.ReadByte();
        }
    }
}
