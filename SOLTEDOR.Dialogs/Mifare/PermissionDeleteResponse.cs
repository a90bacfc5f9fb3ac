/*
 * Reply to the permission delete request; it takes PermissionDeleteRequest.DialogCommand, so both
 * share 0x87, and leaves all handling to its base class.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionDeleteResponse : SoltedorMultiElementWriteResponse
    {
        public PermissionDeleteResponse()
            : base(PermissionDeleteRequest.DialogCommand)
        {
        }

        private PermissionDeleteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights) 
            : base(command, accessRights)
        {
        }
    }
}
