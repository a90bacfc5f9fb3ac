/*
 * Parses the reply to 0x86: a status byte, a count byte, then PermissionDataset records until the
 * data ends. The base gets header length 2 (status and count) and record length 18, the size of
 * one PermissionDataset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionsReadResponse : SoltedorMultiElementReadResponse<PermissionDataset>
    {
        public byte Count { get; set; }
        public PermissionsReadResponse()
            : base(PermissionsReadRequest.DialogCommand, default(SoltedorDialogAccessRightFlags), 2, 18)
        {
        }

        private PermissionsReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge) 
            : base(command, accessRights, headerLaenge, datensatzLaenge)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            Count = reader.ReadByte();

            // The number of records read comes from the remaining bytes, not from Count.
            while(!reader.IsAtEnd())
            {
                var dataset = new PermissionDataset();
                dataset.FillFromByteData(reader);
                Elemente.Add(dataset);
            }
        }
    }
}
