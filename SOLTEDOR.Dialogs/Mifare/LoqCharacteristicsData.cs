/*
 * Holds eight enum-valued characteristics and serializes them as one byte each, in a fixed order
 * that BuildByteData and FillFromByteData must both keep.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class LoqCharacteristicsData : SoltedorBinaryBase
    {
        public LoqKmat Kmat { get; set; }

        public LoqFarbmarker Farbmarker { get; set; }

        public LoqLogo Logo { get; set; }

        public LoqUserModus UserModus { get; set; }

        public LoqMontageposition Montageposition { get; set; }

        public LoqAusfuehrung Ausfuehrung { get; set; }

        public LoqHebel Hebel { get; set; }

        public LoqKnaufAusfuehrung KnaufAusfuehrung { get; set; }

        #region SoltedorBinaryBase

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Each enum is narrowed to a byte, so only underlying values up to 255 round-trip
            // unchanged.
            writer.Write((byte)Kmat);
            writer.Write((byte)Farbmarker);
            writer.Write((byte)Logo);
            writer.Write((byte)UserModus);
            writer.Write((byte)Montageposition);
            writer.Write((byte)Ausfuehrung);
            writer.Write((byte)Hebel);
            writer.Write((byte)KnaufAusfuehrung);

            // Zero padding is appended after the eight field bytes, and FillFromByteData consumes
            // only those eight without skipping any padding.
            writer.FillWithZeroToLength(15);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // There are no range checks, so a byte with no matching member still casts to the enum
            // type without error.
            this.Kmat = (LoqKmat)reader.ReadByte();
            this.Farbmarker = (LoqFarbmarker)reader.ReadByte();
            this.Logo = (LoqLogo)reader.ReadByte();
            this.UserModus = (LoqUserModus)reader.ReadByte();
            this.Montageposition = (LoqMontageposition)reader.ReadByte();
            this.Ausfuehrung = (LoqAusfuehrung)reader.ReadByte();
            this.Hebel = (LoqHebel)reader.ReadByte();
            this.KnaufAusfuehrung = (LoqKnaufAusfuehrung)reader.ReadByte();
        }

        #endregion
    }
}
