using System.Collections;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Enums
{
    /// <summary>
    /// Dialogklasse für die Enum-Info der Event-Codes.
    /// Ein Byte besteht aus folgender Datenmenge:
    /// 
    /// Bit  0 1 : Nummer des Readers (00..11)
    /// Bit  2   : Dreheinrichtung (0..1)
    /// Bit  3 4 : Anzahl der Drehungen (00..11)
    /// Bit  5 6 7 : Zusatz-Infos zum Event-Code
    /// </summary>
    public class EventInfo
    {
        /// <summary>
        /// Nummer des Readers (00..11)
        /// </summary>
        public byte ReaderNumber
        {
            get;
            set;
        }
        /// <summary>
        /// Dreheinrichtung (0..1)
        /// </summary>
        public byte TurnDirection
        {
            get;
            set;
        }
        /// <summary>
        /// Anzahl der Drehungen (00..11)
        /// </summary>
        public byte TurnCount
        {
            get;
            set;
        }
        /// <summary>
        /// Zusatz-Infos zum Event-Code
        /// </summary>
        public byte EventCodeInfoValue
        {
            get;
            set;
        }

        /// <summary>
        /// Interpretiert die Informationen aus einem Info-Feld.
        /// </summary>
        /// <param name="arrayInfo">Info-Feld (BitArray der Länge 8)</param>
        /// <returns>Interpretiertes Info-Feld</returns>
        public static EventInfo CreateInfo(BitArray arrayInfo)
        {
            var info = new EventInfo();
            info.ReaderNumber = (byte)TypConvertierungen.BooleansToInt(new[] { arrayInfo[0], arrayInfo[1] });
            info.TurnDirection = (byte)TypConvertierungen.BooleansToInt(new[] { arrayInfo[2] });
            info.TurnCount = (byte)TypConvertierungen.BooleansToInt(new[] { arrayInfo[3], arrayInfo[4] });
            info.EventCodeInfoValue = (byte)TypConvertierungen.BooleansToInt(new[] { arrayInfo[5], arrayInfo[6], arrayInfo[7] });

            return info;
        }

        /// <summary>
        /// Erstelle ein BitArray (Info-Feld) aus einem Info-Dialog-Objekt.
        /// </summary>
        /// <param name="info">Info-Dialog-Objekt</param>
        /// <returns>Binärdarstellung des Info-Dialog-Objektes</returns>
        public static BitArray CreateBitArray(EventInfo info)
        {
            BitArray arrayResult = new BitArray(8);

            bool[] arrayTemp;

            arrayTemp = TypConvertierungen.IntToBooleans(info.ReaderNumber, 2);
            arrayResult.Set(7, arrayTemp[0]);
            arrayResult.Set(6, arrayTemp[1]);

            arrayTemp = TypConvertierungen.IntToBooleans(info.TurnDirection, 1);
            arrayResult.Set(5, arrayTemp[0]);

            arrayTemp = TypConvertierungen.IntToBooleans(info.TurnCount, 2);
            arrayResult.Set(4, arrayTemp[0]);
            arrayResult.Set(3, arrayTemp[1]);

            arrayTemp = TypConvertierungen.IntToBooleans(info.EventCodeInfoValue, 3);
            arrayResult.Set(2, arrayTemp[0]);
            arrayResult.Set(1, arrayTemp[1]);
            arrayResult.Set(0, arrayTemp[2]);

            return arrayResult;
        }

        public override string ToString()
        {
            var b = new System.Text.StringBuilder();
            b.AddKeyValueLine("ReaderNumber", this.ReaderNumber.ToString());
            b.AddKeyValueLine("TurnDirection", this.TurnDirection.ToString());
            b.AddKeyValueLine("TurnCount", this.TurnCount.ToString());
            b.AddKeyValueLine("EventCodeInfoValue", this.EventCodeInfoValue.ToString());
            return b.ToString();
        }
    }
}
