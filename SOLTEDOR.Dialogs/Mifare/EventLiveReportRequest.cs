/*
 * Event list dialog with command 96. It starts with a 14-byte header: the last stored event
 * number, the first event number in this reply, a 2-byte device ID and a 4-byte event count.
 * 14-byte EventDataset records follow the header. Parsing reads records until the input ends, so
 * the record count comes from the data length, not from AnzahlEreignisse. The protected
 * constructor lets EventReadResponse reuse the same layout under another command.
 */
using System.Text;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventLiveReportRequest : SoltedorMultiElementReadResponse<EventDataset>
  {
    #region Constructors

    public EventLiveReportRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.NoRight, 14, 14)
    {
    }

    protected EventLiveReportRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights, 14, 14)
    {
    }

    private EventLiveReportRequest(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge) : base(command, accessRights, headerLaenge, datensatzLaenge)
    {
    }

    #endregion

    #region Properties

    public uint LastExistingEventInDB { get; set; }

    public uint FirstEventInResponse { get; set; }

    public short DeviceID { get; set; }

    public  int AnzahlEreignisse { get; set; }
    #endregion


    #region Overrides of SoltedorMultiElementReadResponse<EventDataset>

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      LastExistingEventInDB = reader.ReadUInt32();
      FirstEventInResponse = reader.ReadUInt32();
      DeviceID = reader.ReadInt16();
      AnzahlEreignisse = reader.ReadInt32();

      // Records are numbered one after another from FirstEventInResponse: with 100 there and three
      // records, they get 100, 101 and 102.
      var index = FirstEventInResponse;
      while (!reader.IsAtEnd())
      {
        var dataset = new EventDataset();
        dataset.FillFromByteData(reader);
        dataset.LaufendeNummer = index;
        index++;
        Elemente.Add(dataset);
      }
    }
    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(LastExistingEventInDB);
      writer.Write(FirstEventInResponse);
      writer.Write(DeviceID);
      // The list size goes where AnzahlEreignisse was read, so the property itself is never
      // written and the header always matches the records that follow.
      writer.Write(Elemente.Count);

      foreach (EventDataset t in Elemente)
      {
        t.BuildByteData(writer);
      }
    }

    public override string ToString()
    {
      var ret = new StringBuilder();
      ret.AddKeyValueLine("LastExistingEventInDB", LastExistingEventInDB.ToString());
      ret.AddKeyValueLine("FirstEventInResponse", FirstEventInResponse.ToString());
      ret.AddKeyValueLine("DeviceID", DeviceID.ToString());
      ret.AddKeyValueLine("AnzahlEreignisse", AnzahlEreignisse.ToString());

      ret.AppendLine("********Ereignisse************");

      foreach (EventDataset e in Elemente)
      {
        ret.Append(e.ToString());
        ret.AppendLine();
      }

      return ret.ToString();
    }

    #endregion

    public static byte DialogCommand = 96;
  }
}
