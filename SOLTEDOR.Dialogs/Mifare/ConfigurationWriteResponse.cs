/*
 * Status-only response to command 0x6E that reuses the request's command byte, grants no access
 * rights and adds no fields to StatusOnlySoltedorDialog.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="ConfigurationWriteRequest"/> dialog.
    /// </summary>
    public class ConfigurationWriteResponse : StatusOnlySoltedorDialog
    {
        public ConfigurationWriteResponse() : base(ConfigurationWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        { }

        private ConfigurationWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }
    }
}
