/*
 * Holds one 14-byte event record: a code byte, an info byte unpacked into EventInfo, a 4-byte time
 * value, a 1-byte type and a 7-byte UID, with the type and UID kept as hex strings. LaufendeNummer
 * is not part of the record; EventLiveReportRequest assigns it from the record's position in its
 * list.
 */
using System.Text;
using SOLTEDOR.Enums;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class EventDataset : SoltedorDataset
    {
        #region Properties

        public byte EreignisCode { get; set; }

        public EventInfo InfoByte { get; set; }

        public int TimeUnix { get; set; }

        public string Typ { get; set; }

        public string UID { get; set; }

        public uint LaufendeNummer { get; set; }

        #endregion

        #region Constructors

        public EventDataset()
        {
            InfoByte = new EventInfo();
        }

        #endregion

        #region Overrides of SoltedorDataset

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            EreignisCode = reader.ReadByte();
            InfoByte = EventInfo.CreateInfo(reader.ReadBitArray(1));
            TimeUnix = (int)reader.ReadUInt32();
            Typ = reader.ReadHexString(1);
            UID = reader.ReadHexString(7);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(EreignisCode);
            writer.Write(EventInfo.CreateBitArray(InfoByte));
            writer.Write((uint)TimeUnix);
            // Typ and UID must hold hex text that converts back to 1 and 7 bytes, or the written
            // record no longer fills 14 bytes.
            writer.Write(TypConvertierungen.HexStringToByteArray(Typ));
            writer.Write(TypConvertierungen.HexStringToByteArray(UID));
        }

        public override string ToString()
        {
            var ret = new StringBuilder();
            ret.AddKeyValueLine("EreignisCode", EreignisCode.ToString());
            ret.Append(InfoByte.ToString());
            ret.AddKeyValueLine("TimeUnix", TimeUnix.ToString());
            ret.AddKeyValueLine("Typ", Typ);
            ret.AddKeyValueLine("UID", UID);
            ret.AddKeyValueLine("LaufendeNummer", LaufendeNummer.ToString());

            return ret.ToString();
        }

        #endregion

        /// <summary>
        /// Joins type and UID with a dot, so Typ "T" and UID "U" give "T.U"; a null part adds
        /// nothing.
        /// </summary>
        public string GetTypUID()
        {
            var ret = new StringBuilder();

            ret.Append(Typ);
            ret.Append(".");
            ret.Append(UID);

            return ret.ToString();
        }
    }
}
