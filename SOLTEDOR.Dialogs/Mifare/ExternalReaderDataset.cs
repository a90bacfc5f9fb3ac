/*
 * Reader list block: a count byte, then three 5-byte SoltedorAddress slots, 16 bytes in all. All
 * three slots are always written and read, whatever Anzahl says.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class ExternalReaderDataset : SoltedorDataset
  {
    public ExternalReaderDataset()
    {
      // Each slot starts with a new address, so BuildByteData can call ToByteArray on all three
      // without null checks.
      Anzahl = 0;
      Leser1 = new SoltedorAddress();
      Leser2 = new SoltedorAddress();
      Leser3 = new SoltedorAddress();
    }

    public byte Anzahl { get; set; }
    public SoltedorAddress Leser1 { get; set; }
    public SoltedorAddress Leser2 { get; set; }
    public SoltedorAddress Leser3 { get; set; }


    #region Overrides of SoltedorDataset

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(Anzahl);
      writer.Write(Leser1.ToByteArray());
      writer.Write(Leser2.ToByteArray());
      writer.Write(Leser3.ToByteArray());
    }

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      Anzahl = reader.ReadByte();
      // Each address is a fixed 5 bytes, so the slot size must stay in step with SoltedorAddress.
      Leser1 = SoltedorAddress.FromByteArray(reader.ReadBytes(5));
      Leser2 = SoltedorAddress.FromByteArray(reader.ReadBytes(5));
      Leser3 = SoltedorAddress.FromByteArray(reader.ReadBytes(5));
    }

    #endregion
  }
}
