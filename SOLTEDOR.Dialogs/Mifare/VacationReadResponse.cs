/*
 * Parses the reply to command 0x96 as a status byte, a count byte, then that many VacationDataset
 * records appended to Elemente.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="VacationReadRequest"/> dialog.
    /// </summary>
    public class VacationReadResponse : SoltedorMultiElementReadResponse<VacationDataset>
    {
        /// <summary>
        /// The base class receives 2 and 8 as header and record lengths; the overriding
        /// FillFromByteData does not refer to them.
        /// </summary>
        public VacationReadResponse() : base(VacationReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None, 2, 8) { }
        private VacationReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge) : base(command, accessRights, headerLaenge, datensatzLaenge) { }
        public byte Count { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            Count = reader.ReadByte();
            // The record count comes from the payload. Zero reads no records, and because records
            // are appended, a reused instance keeps the ones it read before.
            for (int i = 1; i <= Count; i++)
            {
                var data = new VacationDataset();
                data.FillFromByteData(reader);
                Elemente.Add(data);
            }
        }
    }
}
