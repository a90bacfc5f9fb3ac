/*
 * Count/offset read request for command 0x96 that defaults to 22 entries from offset 0, the same
 * number VacationWriteRequest uses as its maximum.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class VacationReadRequest : SoltedorCountOffsetRequest
    {
        public VacationReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel)
        {
            Count = 22;
            Offset = 0;
        }

        private VacationReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
        }
        public static byte DialogCommand = 0x96;
    }
}
