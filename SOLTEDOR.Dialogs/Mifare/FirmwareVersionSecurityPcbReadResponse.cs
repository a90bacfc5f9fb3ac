/*
 * Parses the security PCB version reply. It uses the same FirmwareVersionDataset and the same
 * status-then-dataset order as the main firmware version reply and differs only in the command
 * byte it takes from FirmwareVersionSecurityPcbReadRequest.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Extensions;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// Reply to FirmwareVersionSecurityPcbReadRequest: status then the version dataset. It only
  /// reads.
  /// </summary>
  public class FirmwareVersionSecurityPcbReadResponse : SoltedorDialog
  {
    #region Properties

    public FirmwareVersionDataset Data { get; set; }

    #endregion

    #region Constructors

    public FirmwareVersionSecurityPcbReadResponse()
      : base(FirmwareVersionSecurityPcbReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight)
    {
      // FillFromByteData fills this instance in place, so any reference already held to Data sees
      // the new values.
      Data = new FirmwareVersionDataset();
    }

    private FirmwareVersionSecurityPcbReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }
    #endregion


    #region Overrides of SoltedorDialog

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      ReadStatusByte(reader);
      Data.FillFromByteData(reader);
    }

    #endregion

  }
}
