/*
 * Reply that carries the external reader list: a status byte, then an ExternalReaderDataset,
 * parsed and built in that order under ExternalReaderReadRequest's command.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class ExternalReaderReadResponse : SoltedorDialog
  {
    #region Properties

    public ExternalReaderDataset Data { get; set; }
    #endregion

    #region Constructors

    public ExternalReaderReadResponse() : base(ExternalReaderReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoRight)
    {
      Data = new ExternalReaderDataset();
    }

    private ExternalReaderReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
    {
    }

    #endregion

    #region Overrides of SoltedorDialog


    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      ReadStatusByte(reader);
      // Data is replaced by the object the reader returns rather than filled in place; the as-cast
      // leaves Data null if that object is not an ExternalReaderDataset.
      Data = reader.ReadObject(new ExternalReaderDataset()) as ExternalReaderDataset;
    }

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      WriteStatusByte(writer);
      writer.Write(Data);
    }

    #endregion
  }
}
