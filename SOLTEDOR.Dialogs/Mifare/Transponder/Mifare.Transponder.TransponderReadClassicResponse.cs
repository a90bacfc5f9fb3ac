using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for reading a mifare classic transponder
    /// </summary>
    public class TransponderReadClassicResponse : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderReadClassicResponse() : base(TransponderReadClassicRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Number of bytes to read
        /// </summary>
        public byte DataLength { get; set; }
        /// <summary>
        /// Data that was read from transponder
        /// </summary>
        public byte[] Data { get; set; }

        /// <summary>
        /// Fill from reply and assign bytes to class variables
        /// </summary>
        /// <param name="reader"></param>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // If only the status byte arrives, DataLength stays zero and Data stays null.
            if (!reader.IsAtEnd())
            {
                DataLength = reader.ReadByte();
                // Reads exactly DataLength bytes, which is at most 255, and ignores anything after
                // them.
                Data = reader.ReadBytes(DataLength);
            }
        }
    }
}
