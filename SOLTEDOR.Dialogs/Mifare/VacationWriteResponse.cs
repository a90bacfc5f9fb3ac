/*
 * Reply to command 0x95 that reuses the request's command byte, grants no access rights and adds
 * nothing to SoltedorMultiElementWriteResponse.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="VacationWriteRequest"/> dialog.
    /// </summary>
    public class VacationWriteResponse : SoltedorMultiElementWriteResponse
    {
        public VacationWriteResponse() : base(VacationWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None) { }

        private VacationWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights) { }
    }
}
