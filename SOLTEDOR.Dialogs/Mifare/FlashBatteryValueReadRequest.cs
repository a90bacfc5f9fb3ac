/*
 * Builds the battery-sample request, and FlashBatteryValueReadResponse takes DialogCommand to pair
 * its reply with it. Only BuildByteData is overridden, so the class writes the two values but does
 * not parse them back.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// Asks for battery samples starting at StartAddress, sending StartAddress then Count as 32-bit
  /// values.
  /// </summary>
  public class FlashBatteryValueReadRequest : SoltedorDialog
  {
    #region Properties

    public uint StartAddress { get; set; }

    public uint Count { get; set; }

    #endregion

    #region Constructors

    /// <summary>
    /// Its only right is BasicEventMgmtRight, with none of the communication-channel flags that the
    /// other requests carry.
    /// </summary>
    public FlashBatteryValueReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
    {
    }

    /// <summary>
    /// For example, (0, 10) writes StartAddress 0 and then Count 10.
    /// </summary>
    public FlashBatteryValueReadRequest(uint startAddress, uint count) : base(DialogCommand, SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
    {
      StartAddress = startAddress;
      Count = count;
    }

    private FlashBatteryValueReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion
    
    #region Overrides of SoltedorDialog

    /// <summary>
    /// StartAddress must come before Count, matching the order of the constructor arguments.
    /// </summary>
    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(StartAddress);
      writer.Write(Count);
    }

    #endregion


    public static byte DialogCommand = 35;
  }
}
