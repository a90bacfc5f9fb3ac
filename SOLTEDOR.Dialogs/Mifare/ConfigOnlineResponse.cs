/*
 * Reads and writes the 0xAA reply under the request's command byte: a status byte, then the online
 * configuration dataset, in the same order both ways.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reply to <see cref="ConfigOnlineRequest"/>: a status byte, then the 104-byte online configuration.
    /// </summary>
    public class ConfigOnlineResponse : SoltedorDialog
    {
        public ConfigOnlineDataset Data { get; set; }

        public ConfigOnlineResponse()
            : base(ConfigOnlineRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
            // Created here because FillFromByteData fills this instance in place rather than
            // making a new one.
            Data = new ConfigOnlineDataset();
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            Data.FillFromByteData(reader);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(Data);
        }
    }
}
