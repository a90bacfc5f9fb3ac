/*
 * Status-only reply to the reader list write, tied to it through ExternalReaderWriteRequest's
 * command 248.
 */
using SOLTEDOR.Enums;
using SOLTEDOR.Enums.Firmware;


namespace SOLTEDOR.Dialogs.Mifare
{
  public class ExternalReaderWriteResponse : StatusOnlySoltedorDialog
  {
    public ExternalReaderWriteResponse() : base(ExternalReaderWriteRequest.DialogCommand) { }

    private ExternalReaderWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }
  }
}
