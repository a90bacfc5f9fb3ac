/*
 * Parses the answer to the RFNM I/O read request. It shares command byte 0xe6 with the request,
 * reads the status byte and then hands the rest of the payload to an RfnmIoDataset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RfnmIoReadResponse : SoltedorDialog
    {
        public RfnmIoDataset Daten { get; set; }

        public RfnmIoReadResponse()
            : base(RfnmIoReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
            Daten = new RfnmIoDataset();
        }

        private RfnmIoReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // No check of Status comes between the two reads.
            Daten.FillFromByteData(reader);
        }
    }
}
