/*
 * Parses the reply to SpecialTransponderReadRequest into a list of SpecialTransponderDataset
 * elements. The 2 and 10 given to the base are the header and element lengths: a status byte plus
 * a count byte, then 10 bytes per transponder.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderReadResponse : SoltedorMultiElementReadResponse<SpecialTransponderDataset>
    {
        public byte Count { get; set; }

        public SpecialTransponderReadResponse()
            : base(SpecialTransponderReadRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None, 2, 10)
        {
        }

        protected SpecialTransponderReadResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights, 2, 10)
        {
        }
        private SpecialTransponderReadResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge)
            : base(command, accessRights, headerLaenge, datensatzLaenge)
        {
        }

        /// <summary>
        /// After the status and count bytes, it keeps reading datasets until the reader is at its
        /// end, so the count byte does not bound the loop. For example, a 32-byte payload gives 2
        /// header bytes and three elements of 10 bytes each.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            base.ReadStatusByte(reader);
            this.Count = reader.ReadByte();

            while( ! reader.IsAtEnd() )
            {
                SpecialTransponderDataset st = new SpecialTransponderDataset();
                st.FillFromByteData(reader);
                this.Elemente.Add(st);
            }
        }
    }
}
