using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Special-function timing values. Layout: five ushort values followed by two bytes, 12 bytes
    /// in total. The units are given in each property's summary.
    /// </summary>
    public class SpecialFunctionTimesDataset : SoltedorDataset
    {
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Zeit (100 ms) der Eingabebereitschaft am Bedienfeld nach Präsentation des Transponders 
        /// </summary>
        public ushort ExtraCriteriumInputDelay { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Zeit (100 ms) für die Präsentation des Transponders am Schreib-/Lesegerät nach einer ersten Transponder-/Schlüsselerkennung 
        /// </summary>
        public ushort ExtraCriteriumTransponderDelay { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Zeit in Minuten, die ein Transponder gesperrt ist, wenn er“wegen Nichteinhaltung der Wartezeit, mit den Spezialfunktionen Anti Passback oder 4 Augenprinzip abgelehnt wurde. 
        /// Der Transponder ist für den entsprechenden Eingang“ in diesem Zeitraum “gesperrt“. Der Ausgang kann benutzt werden. Dieser Zeitraum wiederholt Zutritte über den selben Transponder oder den selben“ Leser des Eingangs werden abgewiesen. 
        /// Mit dem Zugang am gesperrten Eingang erhält der Anwender eine entsprechend Meldung. Dieser Eintrag muss einen Zähler für die Unterbindung sofort wiederholter Zutritte überschreiben. 
        /// Ist der eingestellte Zeitraum abgelaufen erhält der Anwender den normalen Zugriff auf die gesperrten Berechtigungsbereiche. 
        /// </summary>
        public ushort TemporaryReleaseWaitTime { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Wechsel-Zeit in Minuten. Die Zeit zwischen den beiden Zutritten beim Flip-Flop 
        /// </summary>
        public ushort FlipFlopWaitTime { get; set; }
        /// <summary>
        /// Wartezeit in Sekunden für die Spezialfunktion 4 Augenprinzip 
        /// </summary>
        public ushort FourEyesPrincipleWaitTime { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Quant der Karten-ID zur Transpondererkennung am Zutritt. 
        /// Da einige Kartentypen (zum Beispiel Mifare) eine Zufallszahl bei der Auswertung der Karten-ID mit in die Rechnung einfließen lassen, muss dieser Wert auch (wie auch Schlüsselinhalt = Authentisierung) geprüft werden. 
        /// 
        /// Die Karten-ID besteht aus 40 Bits. Der Wert enthält die Quantzahl der Bits, die bei der Prüfung nicht beachtet werden sollen. Empfohlener Einstellwert ist 8. Einstellbereich ist 0 bis 15. 
        /// </summary>
        public byte ZutrittswiederholsperreInterval { get; set; }
        /// <summary>
        /// (für Zutrittssteuerung) 
        /// Zeit in Stunden wie lange ein Transponder gesperrt bleibt, wenn die ZuIngenurewiederholungssperre wegen Nichtbeachtung der Brutto-Wartezeit ausgelöst hat 
        /// Die Zutrittblockade wird beim Schritt über die Schranke aufgehoben. 
        /// Danach kann der Ausgang deaktiviert werden. 
        /// 24 Stunden entsprechen einem Einstellwert von 0x0195 
        /// Werden mehr als 24 Stunden und 32 Sekunden eingestellt, wird die Einstellung zu 24 Stunden geändert. 
        /// </summary>
        public byte ZutrittswiederholsperreDeletionTime { get; set; }

        /// <summary>
        /// Defaults: 10 × 100 ms = 1 s for both input delays. The wait times default to 20 in their
        /// own units.
        /// </summary>
        public SpecialFunctionTimesDataset()
        {
            ExtraCriteriumInputDelay = 10;
            ExtraCriteriumTransponderDelay = 10;
            TemporaryReleaseWaitTime = 20;
            FlipFlopWaitTime = 20;
            FourEyesPrincipleWaitTime = 20;
            // The summary gives 0 to 15 as the valid range. The setter does not check it.
            ZutrittswiederholsperreInterval = 4;
            ZutrittswiederholsperreDeletionTime = 8;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // The write order must match FillFromByteData exactly, because the fields carry no
            // tags.
            writer.Write(ExtraCriteriumInputDelay);
            writer.Write(ExtraCriteriumTransponderDelay);
            writer.Write(TemporaryReleaseWaitTime);
            writer.Write(FlipFlopWaitTime);
            writer.Write(FourEyesPrincipleWaitTime);
            writer.Write(ZutrittswiederholsperreInterval);
            writer.Write(ZutrittswiederholsperreDeletionTime);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ExtraCriteriumInputDelay = reader.ReadUInt16();
            ExtraCriteriumTransponderDelay = reader.ReadUInt16();
            TemporaryReleaseWaitTime = reader.ReadUInt16();
            FlipFlopWaitTime = reader.ReadUInt16();
            FourEyesPrincipleWaitTime = reader.ReadUInt16();
            // The last two fields are single bytes, not ushort.
            ZutrittswiederholsperreInterval = reader.ReadByte();
            ZutrittswiederholsperreDeletionTime = reader.ReadByte();
        }
    }
}
