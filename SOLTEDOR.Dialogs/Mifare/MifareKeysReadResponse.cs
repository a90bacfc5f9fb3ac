/*
 * Parses the key-read reply as a status byte, then a count byte, then 25-byte MifarekeysDataset
 * records until the input ends. BuildByteData writes the same sequence back.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareKeysReadResponse : SoltedorMultiElementReadResponse<MifarekeysDataset>
    {
       
        public byte Anzahl { get; set; }

        #region Constructors

        public MifareKeysReadResponse()
            : base(MifareKeysReadRequest.DialogCommand, 0, 2, 25)
        {
        }

        #endregion ctor
        
        private MifareKeysReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge)
            : base(command, accessRights,headerLaenge,datensatzLaenge)
        { }

        #region Methods

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            this.Anzahl = reader.ReadByte();
            // The loop stops at the end of input rather than after Anzahl records, so
            // Elemente.Count follows the bytes received and can differ from Anzahl.
            while (!reader.IsAtEnd())
            {
                MifarekeysDataset item = new MifarekeysDataset();
                item.FillFromByteData(reader);
                this.Elemente.Add(item);
            }
        }
       
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            this.WriteStatusByte(writer);
            writer.Write(this.Anzahl);
            foreach ( MifarekeysDataset elem in Elemente)
            {
                writer.Write(elem);
            }
            
        }

        #endregion //Methods
    }
}
