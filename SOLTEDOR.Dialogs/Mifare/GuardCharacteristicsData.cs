/*
 * Holds ten characteristics of a device, nine enums and one short, and serializes them as one byte
 * each, in a fixed order shared by BuildByteData and FillFromByteData.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class GuardCharacteristicsData : SoltedorBinaryBase
    {
        public GuardKmat Kmat { get; set; }

        public GuardAussenhaube Aussenhaube { get; set; }

        public GuardInnenhaube Innenhaube { get; set; }

        /// <summary>
        /// Typed as short but carried as one byte. BuildByteData keeps only the low 8 bits, so 300
        /// (0x12C) goes out as 44 (0x2C), and FillFromByteData widens a byte, so values read back
        /// lie between 0 and 255.
        /// </summary>
        public short ZylinderRosette { get; set; }

        public GuardZylinderEntfernung Entfernung { get; set; }

        public GuardFensterfarbe Fensterfarbe { get; set; }

        public GuardLogo Logo { get; set; }

        public GuardDrueckerTyp DrueckerTyp { get; set; }

        public GuardVierkantGroesse VierkantGroesse { get; set; }

        public GuardTuerStaerke TuerStaerke { get; set; }

        #region SoltedorBinaryBase

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)Kmat);
            writer.Write((byte)Aussenhaube);
            writer.Write((byte)Innenhaube);
            writer.Write((byte)ZylinderRosette);
            writer.Write((byte)Entfernung);
            writer.Write((byte)Fensterfarbe);
            writer.Write((byte)Logo);
            writer.Write((byte)DrueckerTyp);
            writer.Write((byte)VierkantGroesse);
            writer.Write((byte)TuerStaerke);

            // Zero padding follows the ten field bytes, and FillFromByteData reads only those ten.
            writer.FillWithZeroToLength(15);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Reads in the same order that BuildByteData writes. Enums are cast without range
            // checks, so an unknown byte becomes an undefined enum value.
            this.Kmat = (GuardKmat)reader.ReadByte();
            this.Aussenhaube = (GuardAussenhaube)reader.ReadByte();
            this.Innenhaube = (GuardInnenhaube)reader.ReadByte();
            this.ZylinderRosette = reader.ReadByte();
            this.Entfernung = (GuardZylinderEntfernung)reader.ReadByte();
            this.Fensterfarbe = (GuardFensterfarbe)reader.ReadByte();
            this.Logo = (GuardLogo)reader.ReadByte();
            this.DrueckerTyp = (GuardDrueckerTyp)reader.ReadByte();
            this.VierkantGroesse = (GuardVierkantGroesse)reader.ReadByte();
            this.TuerStaerke = (GuardTuerStaerke)reader.ReadByte();
        }

        #endregion
    }
}
