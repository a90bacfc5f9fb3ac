/*
 * Holds seven enum-valued characteristics of a device and converts them to and from bytes, one
 * byte per field, in a fixed order that BuildByteData and FillFromByteData must share.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class AcmCharacteristicsData : SoltedorBinaryBase
    {
        public AcmKmat Kmat { get; set; }

        public AcmGeraetetyp Geraetetyp { get; set; }

        public AcmGehaeuse GehaeuseLeser { get; set; }

        public AcmGehaeuse GehaeuseSteuerung { get; set; }

        public AcmAufputzRahmen RahmenLeser { get; set; }

        public AcmAufputzRahmen RahmenSteuerung { get; set; }

        public AcmAbschaltungEreignisse AbschaltungEreignisse { get; set; }

        #region SoltedorBinaryBase

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Each enum is narrowed to a single byte, so only underlying values from 0 to 255
            // round-trip unchanged, and the write order here must match the read order below.
            writer.Write((byte)Kmat);
            writer.Write((byte)Geraetetyp);
            writer.Write((byte)GehaeuseLeser);
            writer.Write((byte)GehaeuseSteuerung);
            writer.Write((byte)RahmenLeser);
            writer.Write((byte)RahmenSteuerung);
            writer.Write((byte)AbschaltungEreignisse);

            // Zero padding is added after the seven field bytes, but FillFromByteData reads only
            // those seven bytes and does not skip the padding.
            writer.FillWithZeroToLength(15);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The reads have no range checks, so a byte with no matching member still casts to the
            // enum without error.
            this.Kmat = (AcmKmat)reader.ReadByte();
            this.Geraetetyp =(AcmGeraetetyp)reader.ReadByte();
            this.GehaeuseLeser = (AcmGehaeuse)reader.ReadByte();
            this.GehaeuseSteuerung = (AcmGehaeuse)reader.ReadByte();
            this.RahmenLeser = (AcmAufputzRahmen)reader.ReadByte();
            this.RahmenSteuerung = (AcmAufputzRahmen)reader.ReadByte();
            this.AbschaltungEreignisse = (AcmAbschaltungEreignisse)reader.ReadByte();
        }

        #endregion
    }
}
