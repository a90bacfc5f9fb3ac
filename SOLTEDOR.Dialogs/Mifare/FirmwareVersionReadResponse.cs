/*
 * Parses and rebuilds the reply to FirmwareVersionReadRequest, taking that request's DialogCommand
 * as its command byte. After the status byte, both methods hand the rest to
 * FirmwareVersionDataset, so reading and writing keep the same field order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Extensions;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// Status byte followed by the 29-byte version dataset, in both directions.
  /// </summary>
  public class FirmwareVersionReadResponse : SoltedorDialog
  {
    #region Properties

    public FirmwareVersionDataset Data { get; set; }

    #endregion

    #region Constructors

    public FirmwareVersionReadResponse()
      : base(FirmwareVersionReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight)
    {
      // Created here so that FillFromByteData can fill the dataset in place with no setup step.
      Data = new FirmwareVersionDataset();
    }

    private FirmwareVersionReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }
    #endregion


    #region Overrides of SoltedorDialog

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      // The status byte comes first on the wire and must be consumed before the dataset is parsed.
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
