/*
 * Parses the reply to command 0xFC as a status byte followed by an SpsHeaderReadDataset, and
 * writes the same layout in the same order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog that returns the present setting for the SPS header.
    /// </summary>
    public class SpsHeaderReadResponse : SoltedorDialog
    {
        public SpsHeaderReadResponse() : base(SpsHeaderReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
            // FillFromByteData fills Daten in place, so it must exist before parsing; only the
            // public constructor creates it.
            Daten = new SpsHeaderReadDataset();
        }

        private SpsHeaderReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public SpsHeaderReadDataset Daten { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The status byte precedes the dataset; this order must match BuildByteData for a
            // round trip.
            this.ReadStatusByte(reader);
            Daten.FillFromByteData(reader);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            this.WriteStatusByte(writer);
            writer.Write(Daten);
        }
    }
}
