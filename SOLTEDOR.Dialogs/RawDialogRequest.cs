/*
 * Carries arbitrary dialog bytes. Command and Len come from the first two bytes of a layer-7
 * array, and everything after them passes through unparsed as RawPayload. RawDialogResponse reuses
 * the same behaviour for answers.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// SOLTEDOR-Dialog-Klasse für beliebige Rohdaten.
    /// </summary>
    public class RawDialogRequest : SoltedorDialog
    {

        /// <summary>
        /// Erstellt ein Raw-Dialog-Objekt
        /// </summary>
        public RawDialogRequest()
            : base(0x00, SoltedorDialogAccessRightFlags.Master | SoltedorDialogAccessRightFlags.Service | SoltedorDialogAccessRightFlags.Confidential | SoltedorDialogAccessRightFlags.SecureIdentNoConfidentAESAccess)
        {
        }

        /// <summary>
        /// Schreibt das Command, die Dialog-Länge und die DialogData in diese Dialogklasse
        /// </summary>
        public void SetRawDialogData(byte[] dialogData)
        {
            // dialogData needs at least two bytes. Len is copied as given and is not checked
            // against the remaining length.
            this.Command = dialogData[0];
            this.Len = dialogData[1];
            this.RawPayload = ArrayHelper.SliceArrayToEnd(dialogData, 2);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Asks for the whole stream length, so everything from the current position to the end
            // goes into RawPayload.
            this.RawPayload = reader.ReadBytes((int)reader.BaseStream.Length);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Writes RawPayload back unchanged. BuildLayer7Data then prefixes it with Command and
            // the actual payload length, not Len.
            writer.Write(this.RawPayload);
        }
    }

    public class RawDialogResponse : RawDialogRequest
    {
        public RawDialogResponse()
            : base()
        {
        }
    }
}
