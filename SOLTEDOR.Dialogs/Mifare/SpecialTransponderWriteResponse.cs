/*
 * Reply to SpecialTransponderWriteRequest, reusing command 0xBC with no access flags. All parsing
 * is handled by SoltedorMultiElementWriteResponse.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderWriteResponse : SoltedorMultiElementWriteResponse
    {
        public SpecialTransponderWriteResponse()
            : base(SpecialTransponderWriteRequest.DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.None)
        {
        }

        private SpecialTransponderWriteResponse(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
