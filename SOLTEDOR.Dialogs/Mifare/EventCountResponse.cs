/*
 * Reply to command 246: a status byte followed by the EventCountDataset, parsed and built in that
 * order. The public constructor creates Data up front because FillFromByteData fills it in place
 * instead of replacing it.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventCountResponse : SoltedorDialog
  {
    #region Properties

    public EventCountDataset Data { get; set; }

    #endregion

    #region Constructors

    public EventCountResponse() : base(EventCountRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight)
    {
      Data = new EventCountDataset();
    }

    /// <summary>
    /// This constructor leaves Data unset.
    /// </summary>
    private EventCountResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorDialog

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      ReadStatusByte(reader);
      Data.FillFromByteData(reader);
    }

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      WriteStatusByte(writer);
      Data.BuildByteData(writer);
    }

    #endregion
  }
}
