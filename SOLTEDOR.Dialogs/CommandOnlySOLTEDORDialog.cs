using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs {
    /// <summary>
    /// Klasse für einfache Dialoge, die nur ein Kommando aber keine Daten im Payload enthalten
    /// </summary>
    public class CommandOnlySOLTEDORDialog : SoltedorDialog {
        /// <summary>
        /// Erstellt ein neues CommandOnlySOLTEDORDialog-Objekt
        /// </summary>
        /// <param name="command">Das SOLTEDOR-Kommando</param>
        /// <param name="accessRights">Die Zugriffsrechte, die zum Ausführen des Kommandos benötigt werden</param>
        protected CommandOnlySOLTEDORDialog(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights) {
        }

        /// <summary>
        /// Zum Bauen der ByteData für dieses Objekt. Es muss nichts von den Bytes gelesen werden, da das Ergebnis
        /// immer leer ist. Deswegen wird das Bauen der Bytes überschrieben.
        /// Das Kommando und die Länge der Daten werden automatisch in den Daten hinzugefügt.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer) {
            // Es sind keine Daten zu schreiben, das Kommando allein reicht
        }

        /// <summary>
        /// Erstellt das Ergebnis Objekt der Daten. In diesem Fall ist das Ergebnis leer,
        /// dementsprechend muss es hier nichts geparsed werden.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Es gibt kein payload mit den Antwortdaten, nur Status.
            // Von daher muss hier auch nichts geparsed werden.
        }
    }
}
