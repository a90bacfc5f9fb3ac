/*
 * Defines the read request for the external reader. ExternalReaderReadResponse takes DialogCommand
 * as its own command byte, which pairs the reply with this request.
 */
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
  /// <summary>
  /// Request with no payload for the external reader settings.
  /// </summary>
  public class ExternalReaderReadRequest : CommandOnlySOLTEDORDialog
  {
    public static byte DialogCommand = 249;

    /// <summary>
    /// Its rights include PointToPointCommunication but not BluetoothCommunication, unlike the
    /// matching write request.
    /// </summary>
    public ExternalReaderReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.PointToPointCommunication | SoltedorDialogAccessRightFlags.ConnectCasingProhibited)
    {
    }

    private ExternalReaderReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

  }
}
