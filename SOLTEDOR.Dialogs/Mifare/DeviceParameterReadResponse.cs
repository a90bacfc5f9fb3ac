/*
 * Reads and writes the 0xB0 reply under the request's command byte: a status byte, then the
 * 12-byte device parameter dataset, in that order both ways.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reply to <see cref="DeviceParameterReadRequest"/>: a status byte, then the 12-byte dataset.
    /// </summary>
    public class DeviceParameterReadResponse : SoltedorDialog
    {
        public DeviceParameterDataset Data { get; set; }

        public DeviceParameterReadResponse()
            : base(DeviceParameterReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
            Data = new DeviceParameterDataset();
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // Fills the instance made in the constructor; after the status byte the dataset takes
            // the next 12 bytes.
            Data.FillFromByteData(reader);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(Data);
        }
    }
}
