/*
 * Parses the answer to the routing read request, command byte 0x6C: a status byte followed by one
 * RoutingDataset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingReadResponse : SoltedorDialog
    {
        public RoutingDataset Daten { get; set; }

        public RoutingReadResponse()
            : base(RoutingReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
        }

        /// <summary>
        /// NICHT benutzen, wird von von Standard Dialog verwendet
        /// </summary>
        /// <param name="command"></param>
        /// <param name="accessRights"></param>
        private RoutingReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // Creates a new dataset on each parse rather than overwriting the earlier one. Daten
            // stays null until the first parse, and the return value of ReadObject is not used.
            Daten = new RoutingDataset();
            reader.ReadObject(Daten);
        }
    }
}
