/*
 * Represents one transponder permission and converts it to and from an 18-byte record. The record
 * holds a type byte, 7 UID bytes, an auth mode byte, two 3-byte dates, and then the weekly plan,
 * special function and SPS bytes (1+7+1+3+3+1+1+1). This matches the record length 18 that
 * PermissionsReadResponse passes to its base. BuildByteData and FillFromByteData must keep the
 * same order and widths. On write, a Wochenplan of 255 outside se_only replaces both dates with
 * fixed bytes, and reading caps the end date.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionDataset : SoltedorDataset
    {
        public PermissionDataset()
        {
            // Defaults to seven zero bytes, the width FillFromByteData reads. BuildByteData writes
            // the array as it is, so a UID of another length shifts every later field.
            TransponderUID = new byte[7];
        }

        public byte TransponderTyp
        {
            get;
            set;
        }

        public byte[] TransponderUID
        {
            get;
            set;
        }

        public AuthModes AuthMode
        {
            get;
            set;
        }

        public DateTime GueltigVon
        {
            get;
            set;
        }

        public DateTime GueltigBis
        {
            get;
            set;
        }

        public byte Wochenplan
        {
            get;
            set;
        }

        public byte Sonderfunktion
        {
            get;
            set;
        }

        public byte SPSBits
        {
            get;
            set;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write((byte)AuthMode);

            // With Wochenplan 255, unless the mode is se_only, GueltigVon and GueltigBis are not
            // sent; the fixed 3-byte values of WriteMinDate and WriteMaxDate go out in their
            // place.
            if (Wochenplan == 255 && AuthMode != AuthModes.se_only)
            {
                WriteMinDate(writer);
                WriteMaxDate(writer);
            }
            else
            {
                writer.WriteDateTimeInMinutes(GueltigVon, 3, 5);
                writer.WriteDateTimeInMinutes(GueltigBis, 3, 5, false);
            }

            writer.Write(Wochenplan);
            writer.Write(Sonderfunktion);
            writer.Write(SPSBits);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TransponderTyp = reader.ReadByte();
            TransponderUID = reader.ReadBytes(7);
            AuthMode = (AuthModes)reader.ReadByte();

            GueltigVon = reader.ReadDateTimeInMinutes(3, 5);
            GueltigBis = reader.ReadDateTimeInMinutes(3, 5);
            // Keeps GueltigBis no later than DatumUhrzeit.MaxGeraeteDate, whatever the three bytes
            // decode to.
            if (GueltigBis > DatumUhrzeit.MaxGeraeteDate)
            {
                GueltigBis = DatumUhrzeit.MaxGeraeteDate;
            }

            Wochenplan = reader.ReadByte();
            Sonderfunktion = reader.ReadByte();
            SPSBits = reader.ReadByte();
        }

        private static void WriteMinDate(SoltedorBinaryWriter writer)
        {
            writer.Write(new byte[] {0x01, 0x00, 0x00});
        }

        private static void WriteMaxDate(SoltedorBinaryWriter writer)
        {
            writer.Write(new byte[] {0xFF, 0xFF, 0xFF});
        }
    }
}
