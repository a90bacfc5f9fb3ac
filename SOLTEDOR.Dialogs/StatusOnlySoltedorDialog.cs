using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Klasse für einfache Respone-Dialoge, die nur ein Status Byte liefern
    /// </summary>
    public class StatusOnlySoltedorDialog : SoltedorDialog
    {
        /// <summary>
        /// Erstellt ein neues StatusOnlySOLTEDORDialog-Objekt
        /// </summary>
        /// <param name="command">Das SOLTEDOR-Kommando</param>
        /// <param name="accessRights">Die Zugriffsrechte, die zum Ausführen des Kommandos benötigt werden</param>
        protected StatusOnlySoltedorDialog(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        /// <summary>
        /// Für Antworten ohne eigene Zugriffsrechte (SoltedorDialogAccessRightFlags.None).
        /// </summary>
        protected StatusOnlySoltedorDialog(byte command)
            : this(command, SoltedorDialogAccessRightFlags.None)
        {
        }

        /// <summary>
        /// Liest den Status aus einer byte-Array aus. Andere Daten des Dialogs gibt es bei diesem Dialog nicht.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
        }


        /// <summary>
        /// Schreibt den Status. Andere Daten des Dialogs gibt es bei diesem Dialog nicht.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            this.WriteStatusByte(writer);
        }
    }
}
