/*
 * Sends a full SpecialFunctionDivDataset as the payload of command 0xA4, with no status byte.
 * SpecialFunctionDivWriteResponse reuses the same command for its reply.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialFunctionDivWriteRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0xA4;

        public SpecialFunctionDivDataset Daten { get; set; }

        public SpecialFunctionDivWriteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceSpecificPaketserver)
        {
            // Gives the request the dataset defaults (for example FlipFlopConfig 1 and four-entry
            // AreaIds and DeviceIds), so it can be built without assigning Daten.
            this.Daten = new SpecialFunctionDivDataset();
        }

        private SpecialFunctionDivWriteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        /// <summary>
        /// The dataset writes exactly four AreaIds and four DeviceIds, so both arrays need at least
        /// four entries.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Daten.BuildByteData(writer);
        }

        /// <summary>
        /// Reads the same layout back without a status byte, unlike SpecialFunctionDivReadResponse.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Daten.FillFromByteData(reader);
        }
    }
}
