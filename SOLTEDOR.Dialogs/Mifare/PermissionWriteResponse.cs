/*
 * Reply to the permission write request; it takes PermissionWriteRequest.DialogCommand, so both
 * share 0x85, and leaves all handling to its base class.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionWriteResponse : SoltedorMultiElementWriteResponse
    {
        public PermissionWriteResponse()
            : base(PermissionWriteRequest.DialogCommand)
        {
        }

        private PermissionWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights) 
            : base(command, accessRights)
        {
        }
    }
}
