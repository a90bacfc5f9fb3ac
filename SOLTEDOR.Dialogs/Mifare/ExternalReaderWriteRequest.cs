/*
 * Writes the external reader list under command 248. Unlike the read reply it has no status byte,
 * so the dataset bytes are the whole payload. FillFromByteData fills Daten in place, which is why
 * the public constructor creates it.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class ExternalReaderWriteRequest : SoltedorDialog
  {
    #region Properties

    public ExternalReaderDataset Daten { get; set; }
    #endregion

    #region Constructors

    public ExternalReaderWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.BluetoothCommunication | SoltedorDialogAccessRightFlags.ConnectCasingProhibited | SoltedorDialogAccessRightFlags.BasicParameterMgmtRight)
    {
      Daten = new ExternalReaderDataset();
    }

    private ExternalReaderWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorDialog

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      Daten.BuildByteData(writer);
    }

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      Daten.FillFromByteData(reader);
    }

    #endregion

    public static byte DialogCommand = 248;
  }
}
