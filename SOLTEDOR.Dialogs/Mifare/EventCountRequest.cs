/*
 * Asks for the event range with a request that carries only command 246. EventCountResponse reuses
 * that number, which pairs its reply with this request.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class EventCountRequest : CommandOnlySOLTEDORDialog
    {
        public static byte DialogCommand = 246;

        public EventCountRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.BluetoothCommunication | SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
        {
            
        }

        private EventCountRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        {
        }

    }
}
