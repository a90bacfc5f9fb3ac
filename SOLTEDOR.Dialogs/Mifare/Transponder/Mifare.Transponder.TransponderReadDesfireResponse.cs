using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{

    /// <summary>
    /// Response for reading a mifare desfire transponder
    /// </summary>
    public class TransponderReadDesfireResponse : SoltedorDialog
	{
        /// <summary>
        /// Constructor
        /// </summary>
        public TransponderReadDesfireResponse() : base(TransponderReadDesfireRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }
        /// <summary>
        /// Length of data that was sent back in dialog
        /// </summary>
        public byte DataLength { get; set; }
        /// <summary>
        /// Actual contents of the file
        /// </summary>
        public byte[] Data { get; set; }
        /// <summary>
        /// Actuel capacity of file, must be read entirely for correct reading, has 2 bytes
        /// </summary>
        public UInt16 ActualFileSize { get; set; }

        /// <summary>
        /// Fill from reply and assign bytes to class variables
        /// </summary>
        /// <param name="reader"></param>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The data fields are filled only when the status is Success. On failure Data stays
            // null, and DataLength and ActualFileSize stay zero.
            ReadStatusByte(reader);
            if (Status == StatusCode.Success)
            {
                DataLength = reader.ReadByte();
                ActualFileSize = reader.ReadUInt16();
                // Reads as many bytes as DataLength announces, and that may be fewer than
                // ActualFileSize.
                Data = reader.ReadBytes(DataLength);
            }
        }
    }
}
