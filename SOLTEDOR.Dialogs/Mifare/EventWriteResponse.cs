/*
 * Status-only reply to the event write, matched to it through EventWriteRequest's command 244.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventWriteResponse : StatusOnlySoltedorDialog
  {
    #region Constructors

    public EventWriteResponse() : base(EventWriteRequest.DialogCommand)
    {
    }

    private EventWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion

  }
}
