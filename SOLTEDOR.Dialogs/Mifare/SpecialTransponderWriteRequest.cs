/*
 * Sends special transponder datasets under command 0xBC, allowed for user status from any packet
 * server source. It passes 10 to the base as maxElemente.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderWriteRequest : SoltedorMultiElementWriteRequest<SpecialTransponderDataset>
    {
        public static byte DialogCommand = 0xBC;

        public SpecialTransponderWriteRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                                | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver,
                                10)
        {
        }
        private SpecialTransponderWriteRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights, byte maxElemente)
            : base(command, accessRights, maxElemente)
        {
        }
    }
}
