/*
 * Serializes the event-range request. FillFromByteData reads the two numbers back in the same
 * order that BuildByteData writes them, so a message round-trips unchanged. Unlike the responses,
 * no status byte comes before them.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// Asks for events in the range FirstWishedEvent to LastWishedEvent, each sent as an unsigned
  /// 32-bit value in that order.
  /// </summary>
  public class EventReadRequest : SoltedorDialog
  {
    #region Properties

    public UInt32 FirstWishedEvent { get; set; }

    public UInt32 LastWishedEvent { get; set; }

    #endregion

    #region Constructors

    public EventReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.BluetoothCommunication | SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
    {
    }

    /// <summary>
    /// The parameterless constructor leaves both numbers at 0. This overload sets the range in one
    /// step, for example (100, 102).
    /// </summary>
    public EventReadRequest(UInt32 firstWishedEvent, UInt32 lastWishedEvent)
      : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.BluetoothCommunication | SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
    {
      FirstWishedEvent = firstWishedEvent;
      LastWishedEvent = lastWishedEvent;
    }

    private EventReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
      : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorDialog

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(FirstWishedEvent);
      writer.Write(LastWishedEvent);
    }

    /// <summary>
    /// The reads must follow the write order of BuildByteData, or first and last come back swapped.
    /// </summary>
    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      FirstWishedEvent = reader.ReadUInt32();
      LastWishedEvent = reader.ReadUInt32();
    }

    #endregion

    /// <summary>
    /// EventReadResponse passes this field to its base constructor, so changing it changes the
    /// command byte in both directions.
    /// </summary>
    public static byte DialogCommand = 245;
  }
}
