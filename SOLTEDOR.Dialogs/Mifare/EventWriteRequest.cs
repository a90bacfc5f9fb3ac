/*
 * Sends one event under command 244: code, info and type bytes, then the UID bytes, ten bytes in
 * all with the default 7-byte UID. Only BuildByteData is overridden, and EventInfo here is a raw
 * byte rather than the bit-mapped EventInfo of EventDataset.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventWriteRequest : SoltedorDialog
  {
    #region Properties

    public byte EventCode { get; set; }
    public byte EventInfo { get; set; }
    public byte EventTyp { get; set; }
    public byte[] EventUID { get; set; }

    #endregion

    #region Constructors

    public EventWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.WirelessCommunication | SoltedorDialogAccessRightFlags.BasicEventMgmtRight | SoltedorDialogAccessRightFlags.BasicParameterMgmtRight)
    {
      // Any array assigned later is written at its own length.
      EventUID = new byte[7];
    }

    private EventWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
      : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorDialog

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(EventCode);
      writer.Write(EventInfo);
      writer.Write(EventTyp);
      writer.Write(EventUID);
    }

    #endregion

    public static byte DialogCommand = 244;
  }
}
