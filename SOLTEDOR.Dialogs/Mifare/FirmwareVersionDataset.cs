/*
 * Firmware version block of 33 bytes: main, sub and version bytes, a 10-byte compilation date, a
 * 4-byte revision number, a 10-byte revision date, two single bytes and a 4-byte CRC. Both methods
 * walk the fields in the same order. The nested dates are filled in place, so the constructor must
 * create them before FillFromByteData runs.
 */
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class FirmwareVersionDataset : SoltedorDataset
  {
    #region Properties

    public byte MainVersion { get; set; }

    public byte SubVersion { get; set; }

    public byte Version { get; set; }

    public FirmwareVersionDateDataset CompilationDate { get; set; }

    public uint SvnRevision { get; set; }

    public FirmwareVersionDateDataset SvnDate { get; set; }

    public byte LocalSvnChanges { get; set; }

    public byte SvnRevisionsMix { get; set; }

    public uint ApplicationCRC { get; set; }
    #endregion

    #region Constructors

    public FirmwareVersionDataset()
    {
      CompilationDate = new FirmwareVersionDateDataset();
      SvnDate = new FirmwareVersionDateDataset();
    }

    #endregion


    #region Overrides of SoltedorDataset

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      MainVersion = reader.ReadByte();
      SubVersion = reader.ReadByte();
      Version = reader.ReadByte();
      // Each date uses 10 bytes, so the revision number starts at offset 13 and the CRC at offset
      // 29.
      CompilationDate.FillFromByteData(reader);
      SvnRevision = reader.ReadUInt32();
      SvnDate.FillFromByteData(reader);
      LocalSvnChanges = reader.ReadByte();
      SvnRevisionsMix = reader.ReadByte();
      ApplicationCRC = reader.ReadUInt32();
    }

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(MainVersion);
      writer.Write(SubVersion);
      writer.Write(Version); 
      writer.Write(CompilationDate);
      writer.Write(SvnRevision);
      writer.Write(SvnDate);
      writer.Write(LocalSvnChanges);
      writer.Write(SvnRevisionsMix);
      writer.Write(ApplicationCRC);
    }

    #endregion

  }
}
