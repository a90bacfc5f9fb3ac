/*
 * Parses battery-sample replies into the inherited Elemente list and pairs with
 * FlashBatteryValueReadRequest through its command byte. The header length 1 and record length 2
 * passed to the base match the status byte and one sample.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// A status byte, then 2-byte battery samples read until the data ends.
  /// </summary>
  public class FlashBatteryValueReadResponse : SoltedorMultiElementReadResponse<FlashBatteryValueDataset>
  {
    #region Constructors

    public FlashBatteryValueReadResponse() : base(FlashBatteryValueReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight, 1, 2)
    {
    }

    private FlashBatteryValueReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
      : base(command, accessRights, 1, 2)
    {
    }

    #endregion

    #region Overrides of SoltedorMultiElementReadResponse<FlashBatteryValueDataset>

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      ReadStatusByte(reader);
      // The loop ignores the requested Count. A status byte followed by 6 bytes adds 3 samples,
      // and a status byte alone adds none.
      while (!reader.IsAtEnd())
      {
        var dataset = new FlashBatteryValueDataset();
        dataset.FillFromByteData(reader);
        Elemente.Add(dataset);
      }
    }

    #endregion
  }
}
