/*
 * Request for command 0xFB whose whole payload is an SpsHeaderWriteDataset, with no status byte.
 * Both directions delegate to that dataset, and SpsHeaderWriteResponse carries the status reply.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to write the SPS header.
    /// </summary>
    public class SpsHeaderWriteRequest : SoltedorDialog
    {
        public SpsHeaderWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        {
            // Both serialization methods dereference Daten, and only this constructor creates it.
            Daten = new SpsHeaderWriteDataset();
        }

        private SpsHeaderWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }

        public static byte DialogCommand = 0xFB;

        public SpsHeaderWriteDataset Daten { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Daten.BuildByteData(writer);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Daten.FillFromByteData(reader);
        }
    }
}
