/*
 * Builds a request dialog that carries only a command byte and access-rights flags, handing both
 * to the CommandOnlySOLTEDORDialog base.
 */
namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Requests the miscellaneous special-function settings with command 0xA5.
    /// </summary>
    public class SpecialFunctionDivReadRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 0xA5;

        /// <summary>
        /// Default construction pairs DialogCommand with the SourceAnyPaketserver access-rights
        /// flag.
        /// </summary>
        public SpecialFunctionDivReadRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
        }

        private SpecialFunctionDivReadRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
