/*
 * Base for responses whose payload is a status byte followed by a count byte. Reading and writing
 * go through the overridable ReadStatusByte and WriteStatusByte, so a subclass can move the status
 * elsewhere.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Abstrakte Klasse für eine SOLTEDOR-Dialog, der eine Statusbyte & Anzahl als Response liefert
    /// </summary>
    public abstract class SoltedorStatusCountResponse : SoltedorDialog
    {
        /// <summary>
        /// Die Anzahl Datensätze
        /// </summary>
        public byte Count { get; set; }

        protected SoltedorStatusCountResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights) { }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            this.Count = reader.ReadByte();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            this.WriteStatusByte(writer);
            writer.Write(this.Count);
        }

        /// <summary>
        /// Throws SOLTEDORDialogException in three cases: no response at all, a status other than
        /// OK, or a confirmed count that differs from expectedCount. It returns normally only when
        /// all three checks pass.
        /// </summary>
        public static void ValidateStatusCountResponse(SoltedorStatusCountResponse response, int expectedCount)
        {
            if (response == null)
            {
                throw new SOLTEDORDialogException("Keine Antwort erhalten.");
            }

            if (response.Status != StatusCode.OK)
            {
                throw new SOLTEDORDialogException("Status != 0");
            }

            if (response.Count != expectedCount)
            {
                throw new SOLTEDORDialogException("Anzahl der geschriebenen Datensaetze falsch!");
            }
        }
    }
}
