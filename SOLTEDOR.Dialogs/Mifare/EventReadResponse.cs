/*
 * Uses the same event list layout as EventLiveReportRequest, but answers EventReadRequest's
 * command and puts a status byte in front. Both methods handle that byte first and then pass the
 * rest to the base layout, so the status must come before the 14-byte header.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventReadResponse : EventLiveReportRequest
  {
    #region Constructors

    public EventReadResponse()
      : base(EventReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight)
    {
    }

    private EventReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorMultiElementReadResponse<EventDataset>

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      ReadStatusByte(reader);
      base.FillFromByteData(reader);
    }
    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      WriteStatusByte(writer);
      base.BuildByteData(writer);
    }

    public override string ToString()
    {
      return base.ToString();
    }

    #endregion
  }
}
