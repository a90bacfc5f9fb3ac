using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Dialog for Transponder Found Request
    /// </summary>
    public class TransponderFoundRequest : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderFoundRequest() : this(DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Constructor new initialization
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        protected TransponderFoundRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
            // The default sizes give a payload of 1+7+1+48+3+48 = 108 bytes.
            TransponderUID = new byte[7];
            SoltedorHeader = new byte[48];
            ObjectHeader = new byte[48];
            ObjectApplicationID = new byte[3];
        }
        /// <summary>
        /// Transponder type (0x09 Mifare DESfire EV1)
        /// </summary>
        public byte TransponderTyp { get; set; }
        /// <summary>
        /// UID of transponder
        /// </summary>
        public byte[] TransponderUID { get; set; }
        /// <summary>
        /// Contents type of transponder
        /// <ul>
        /// <li>0x00 = Keine Information/Keine Application gefunden</li>
        /// <li>0xA0 = Klassische Mifare Transponder</li>
        /// <li>0xA1 = SOLTEDOR Header in Generic Client Application gefunden</li>
        /// <li>0xA2 = Generic Client Application ohne SOLTEDOR Header gefunden</li>
        /// </ul>
        /// </summary>
        public TagContents TransponderContent { get; set; }
        /// <summary>
        /// SOLTEDOR header of the transponder
        /// </summary>
        public byte[] SoltedorHeader { get; set; }
        /// <summary>
        /// Application id on mifare classic
        /// </summary>
        public byte[] ObjectApplicationID { get; set; }
        /// <summary>
        /// Header of the object authentification and application
        /// </summary>
        public byte[] ObjectHeader { get; set; }

        /// <summary>
        /// Write out the payload to send
        /// </summary>
        /// <param name="writer"></param>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write((byte)TransponderContent);
            writer.Write(SoltedorHeader);
            writer.Write(ObjectApplicationID);
            writer.Write(ObjectHeader);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TransponderTyp = reader.ReadByte();
            TransponderUID = reader.ReadBytes(7);
            // The content byte is cast without any check, so a value outside TagContents is kept
            // as a raw number.
            TransponderContent = (TagContents)reader.ReadByte();
            SoltedorHeader = reader.ReadBytes(48);
            ObjectApplicationID = reader.ReadBytes(3);
            // This parse mirrors BuildByteData exactly and has no status byte, unlike most of the
            // replies here.
            ObjectHeader = reader.ReadBytes(48);
        }

        /// <summary>
        /// Command byte
        /// </summary>
        public static new byte DialogCommand = 0xDF;
    }
}
